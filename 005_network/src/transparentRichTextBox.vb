Imports System
Imports System.Windows
Imports System.Windows.Forms

''' <summary>
''' transparent contorl
''' </summary>
''' <remarks></remarks>
Public Class transparentRichTextBox
	Inherits RichTextBox

	''' <summary>
	''' initial all things.
	''' </summary>
	''' <remarks></remarks>
	Public Sub New()
		MyBase.new()
		Me.SetStyle(ControlStyles.UserPaint, True)
		Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
	End Sub

	''' <summary>
	''' set basic settings.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
		Get
			Dim cp As CreateParams = MyBase.CreateParams
			cp.ExStyle = cp.ExStyle Or &H20
			Return cp
		End Get
	End Property

	''' <summary>
	''' do not paint the background of client area.
	''' </summary>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
	End Sub

End Class
