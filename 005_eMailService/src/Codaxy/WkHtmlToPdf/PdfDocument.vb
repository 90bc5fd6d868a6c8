' Holds the settings for one conversion job: the source as Url or Html, header and footer text,
' URLs and fonts, cookies and extra parameters. It contains no logic, and State is an untyped
' value kept with the job.
Namespace Codaxy.WkHtmlToPdf
    Public Class PdfDocument
        Public Property Url As String

        Public Property Html As String

        Public Property HeaderUrl As String

        Public Property FooterUrl As String

        Public Property HeaderLeft As String
        Public Property HeaderCenter As String
        Public Property HeaderRight As String

        Public Property FooterLeft As String
        Public Property FooterCenter As String
        Public Property FooterRight As String

        Public Property State As Object

        ''' <summary>
        ''' Cookies and ExtraParams map names to values, and a Dictionary allows each name only
        ''' once.
        ''' </summary>
        Public Property Cookies As Dictionary(Of String, String)

        Public Property ExtraParams As Dictionary(Of String, String)

        Public Property HeaderFontSize As String

        Public Property FooterFontSize As String

        Public Property HeaderFontName As String

        Public Property FooterFontName As String
    End Class
End Namespace
