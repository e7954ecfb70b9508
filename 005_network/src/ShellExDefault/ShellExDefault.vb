' Defines two constant brace-delimited marker strings, one named for an input file and one for an
' output file.
Namespace ShellExDefault

Public Module ShellExDefault

    Public Const infileIdentify As String = "{{__INFILEID__}}"
    Public Const outfileIdentify As String = "{{__OUTFILEID__}}"
End Module


End Namespace
