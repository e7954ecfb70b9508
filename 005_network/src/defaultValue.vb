' Shared values: integer limits, powers of two, buffer and index markers, character sets that
' cover ASCII and full-width forms, end markers equal to -1, and two cached strings that identify
' the running application.
Imports System.Environment
Imports System.Reflection
Imports System.Windows


Public Module defaultValue

    Public Const maxInt16 As Int16 = &H7FFF

    ''' <summary>
    ''' The S suffix makes this a Short literal. Hex literals wrap, so &amp;H8000S is -32768, and
    ''' &amp;H80000000 below is -2147483648.
    ''' </summary>
    Public Const minInt16 As Int16 = &H8000S

    Public Const maxUInt16 As UInt16 = &HFFFF

    Public Const maxInt32 As Int32 = &H7FFFFFFF

    Public Const minInt32 As Int32 = &H80000000

    Public Const maxUInt32 As UInt32 = &HFFFFFFFFUI

    Public Const maxInt64 As Int64 = &H7FFFFFFFFFFFFFFF

    ''' <summary>
    ''' These two are parsed from decimal text at load time, which is why they are ReadOnly fields
    ''' and not Const.
    ''' </summary>
    Public ReadOnly minInt64 As Int64 = Int64.Parse("-9223372036854775808")

    Public ReadOnly maxUInt64 As UInt64 = UInt64.Parse("18446744073709551615")

    Public Const emptyString As String = ""

    Public Const pow2_8 As Int32 = 1 << 8

    Public Const pow2_16 As Int32 = 1 << 16

    Public Const pow2_24 As Int32 = 1 << 24

    ''' <summary>
    ''' 67108864 is 2 to the power 26, or 64 MiB.
    ''' </summary>
    Public Const maxBuffSize As Int32 = 67108864

    Public Const queryNoInDBIndex As Int32 = -1

    ''' <summary>
    ''' The left and right lists are in matching order: index 0 pairs （ with ）, and index 8 pairs (
    ''' with ). brackets is the left list followed by the right list.
    ''' </summary>
    Public Const leftBrackets As String = "（｛［《＜〔〈【({[<"

    Public Const rightBrackets As String = "）｝］》＞〕〉】)}]>"

    Public Const brackets As String = "（｛［《＜〔〈【({[<）｝］》＞〕〉】)}]>"

    Public Const digits As String = "0123456789０１２３４５６７８９"

    Public Const newlineChars As String = ChrW(&HA) & _
                                              ChrW(&HD)

    Public Const spaceChars As String = " " & _
                                              ChrW(&H9) & _
                                              ChrW(&HB) & ChrW(&HC) & ChrW(&H3000) & newlineChars

    Public Const marks As String = "`~!@#$%^&*-_=+\|;':"",./?｀～！·＃￥％……—＊、｜；‘’：""，。／？" & brackets

    Public Const npos As Int64 = -1

    Public Const eos As Int32 = -1

    Public Const endofstream As Int32 = -1

    Public Const hexdigits As String = "0123456789０１２３４５６７８９abcdefABCDEFａｂｃｄｅｆＡＢＣＤＥＦ"

    Public Const pi As Double = 3.1415926535897932384626433832795

    Public Const e As Double = 2.7182818284590452353602874713527


    Private _applicationSign As String = Nothing
    Private _applicationDescription As String = Nothing

    ''' <summary>
    ''' The result is cached on the first call in the form name-version, for example app-1.0.0.0.
    ''' The executing assembly is used when there is no entry assembly, as happens when unmanaged
    ''' code hosts the program.
    ''' </summary>
    Public Function applicationSign() As String
        If _applicationSign Is Nothing Then
            If Assembly.GetEntryAssembly() Is Nothing Then
                _applicationSign = Assembly.GetExecutingAssembly.GetName.Name & "-" & _
                                   Convert.ToString(Assembly.GetExecutingAssembly.GetName.Version)
            Else
                _applicationSign = Assembly.GetEntryAssembly.GetName.Name & "-" & _
                                   Convert.ToString(Assembly.GetEntryAssembly.GetName.Version)
            End If
        End If

        Return _applicationSign
    End Function

    ''' <summary>
    ''' Extends applicationSign with a space and the Windows Forms company name, and caches the
    ''' result.
    ''' </summary>
    Public Function applicationDescription() As String
        If _applicationDescription Is Nothing Then
            _applicationDescription = defaultValue.applicationSign & " " & Forms.Application.CompanyName
        End If

        Return _applicationDescription
    End Function

End Module
