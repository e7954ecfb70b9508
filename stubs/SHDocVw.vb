' Stand-in for the SHDocVw COM library (Internet Explorer's WebBrowser), which has no COM here. It
' only lets silentWebBrowser compile and be created; nothing raises NavigateError.
Namespace SHDocVw
    Public Delegate Sub DWebBrowserEvents2_NavigateErrorEventHandler(ByVal pDisp As Object, ByRef URL As Object, ByRef Frame As Object, ByRef StatusCode As Object, ByRef Cancel As Boolean)

    Public Interface IWebBrowser2
        Property Silent As Boolean
    End Interface

    Public Class WebBrowser
        Implements IWebBrowser2

        Public Event NavigateError As DWebBrowserEvents2_NavigateErrorEventHandler

        Public Property Silent As Boolean Implements IWebBrowser2.Silent
    End Class
End Namespace
