Option Explicit On
Option Strict On

''' <summary>
''' Read-only stream over a VB file number. Write, SetLength and Flush do nothing.
''' </summary>
Public Class binaryStream
    Inherits System.IO.Stream

    'public static const
    Public Const closed As Integer = 0
    'protected/public members
    Protected Friend filepoint As Integer = closed
    ''' <summary>
    ''' filepoint 0 (closed) means no file is open. offset is kept here and does not move the file
    ''' itself.
    ''' </summary>
    Protected Friend offset As Long = 0
    'properties
    Public Overrides ReadOnly Property CanRead() As Boolean
        Get
            ' Reading is refused both when the stream is closed and when its position is at the end.
            Return filepoint <> closed AndAlso offset < LOF(filepoint)
        End Get
    End Property
    Public Overrides ReadOnly Property CanSeek() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property CanWrite() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides Sub Flush()
    End Sub
    Public Overrides ReadOnly Property Length() As Long
        Get
            Return LOF(filepoint)
        End Get
    End Property
    Public Overrides Property Position() As Long
        Get
            Return offset
        End Get
        Set(ByVal Value As Long)
            offset = Value
        End Set
    End Property

    'methods
    Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        Dim tmpReadByte As Byte
        Dim i As Integer = 0

        If Me.CanRead = True Then
            ' Only what fits in the caller's buffer is read.
            If buffer.Length < offset + count Then
                count = buffer.Length - offset
            End If

            For i = 0 To count - 1
                ' The file position is the field; FileGet counts bytes from 1.
                If Me.offset + i >= LOF(Me.filepoint) Then
                    Exit For
                End If
                FileGet(Me.filepoint, tmpReadByte, Me.offset + i + 1)
                buffer(offset + i) = tmpReadByte
            Next
            Me.offset += i

            ' Returns how many bytes were fetched before EOF was hit.
            Read = i
        Else
            Read = 0
        End If
    End Function

    Public Overrides Function Seek(ByVal offset As Long, ByVal origin As System.IO.SeekOrigin) As Long
        Select Case origin
            Case System.IO.SeekOrigin.Begin
                Me.offset = offset
            Case System.IO.SeekOrigin.Current
                Me.offset += offset
            Case System.IO.SeekOrigin.End
                ' A positive offset counts back from the end: LOF 100 with offset 10 gives 90.
                Me.offset = LOF(filepoint) - offset
        End Select
        Return Me.offset
    End Function

    Public Overrides Sub SetLength(ByVal value As Long)
    End Sub

    Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByRef filename As String, ByVal openAccess As OpenAccess, ByVal openShare As OpenShare)
        MyBase.New()
        Me.open(filename, openAccess, openShare)
    End Sub

    ''' <summary>
    ''' Closes the file, so that its number and handle are free again.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Me.filepoint <> closed Then
            FileClose(Me.filepoint)
            Me.filepoint = closed
        End If
        MyBase.Dispose(disposing)
    End Sub

    Public Sub open(ByRef filename As String, ByVal openAccess As OpenAccess, ByVal openShare As OpenShare)
        ' A file already open is closed first. FreeFile picks an unused file number, so each open
        ' gets its own handle. The position starts again at 0.
        Dispose(True)
        Me.filepoint = FreeFile()
        FileOpen(Me.filepoint, filename, OpenMode.Binary, openAccess, openShare)
        Me.offset = 0
    End Sub
End Class
