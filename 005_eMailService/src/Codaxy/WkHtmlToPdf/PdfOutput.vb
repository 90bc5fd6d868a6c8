Imports System.IO

Namespace Codaxy.WkHtmlToPdf
    ''' <summary>
    '''     Used to set output destination of the <see cref="IPdfConvert" /> service.
    ''' </summary>
    Public Class PdfOutput
        ''' <summary>
        '''     Set the file output path.
        ''' </summary>
        Public Property OutputFilePath As String

        ''' <summary>
        '''     Set the output stream (the stream gets closed after the operation).
        ''' </summary>
        Public Property OutputStream As Stream

        ''' <summary>
        '''     Set the output callback action.
        ''' </summary>
        Public Property OutputCallback As Action(Of PdfDocument, Byte())
    End Class
End Namespace
