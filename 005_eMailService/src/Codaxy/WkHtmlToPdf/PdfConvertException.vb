' Exception types for HTML-to-PDF conversion; the timeout variant derives from the general one, so
' catching PdfConvertException also catches timeouts.
Namespace Codaxy.WkHtmlToPdf
    Public Class PdfConvertException
        Inherits Exception

        Public Sub New(ByVal msg As String)
            MyBase.New(msg)
        End Sub
    End Class

    Public Class PdfConvertTimeoutException
        Inherits PdfConvertException

        Public Sub New()
            MyBase.New("HTML to PDF conversion process has not finished in the given period.")
        End Sub
    End Class
End Namespace
