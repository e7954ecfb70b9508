Imports System
Imports System.Threading

''' <summary>
''' tally: count current step and notify step changed.
''' </summary>
''' <remarks></remarks>
Public Class tally
#Region "declaration"
	''' <summary>
	''' step: the period of each step, default=0, means whatever count is, it always in same step.
	''' </summary>
	''' <remarks></remarks>
	Protected _step As Long
	Protected _count As Long
	Protected mutex As System.Threading.Mutex = Nothing
#End Region

#Region "operations"
	''' <summary>
	''' initialize all members.
	''' </summary>
	''' <remarks></remarks>
	Protected Sub initial()
		mutex = New Mutex()
	End Sub

	Public Sub New()
		initial()
	End Sub

	Public Sub New(ByVal [step] As Long)
		initial()
		Me.step = [step]
	End Sub

	''' <summary>
	''' get current count.
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function count() As Long
		Return _count
	End Function

	''' <summary>
	''' count current.
	''' return true if current count is in step, it means you can trigger step-event.
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function tick() As Boolean
		Dim instep As Boolean
		instep = False

		_debug.assert(mutex.WaitOne(), "cannot lock mutex when tick.")
		_count = _count + 1
		If _count = Long.MaxValue Then
			_count = 0
		End If

		If _step <= 0 OrElse _count Mod _step = 0 Then			' step <= 0 implies one step as count once.
			instep = True
		Else
			instep = False
		End If

		mutex.ReleaseMutex()

		Return instep
	End Function
#End Region

#Region "property"
	''' <summary>
	''' default step-count is 0: every tick will in step.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property [step]() As Long
		Get
			Return _step
		End Get
		Set(ByVal value As Long)
			_debug.assert(mutex.WaitOne(), "cannot lock mutex when set step.")

			_step = value

			mutex.ReleaseMutex()
		End Set
	End Property

#End Region
End Class
