' Stand-in for the outside certificate handler (a COM component that can't be had here) that
' SignaturValidator creates with CreateObject("aloahacerthandler.lib"). It holds no licence:
' LicensedUser is always 0, so the handler's document members behind that check are never
' reached and are not written here.
<ProgId("aloahacerthandler.lib")>
Public Class CertificateHandler
    ''' <summary>
    ''' Above zero once the handler is ready, which it is as soon as it is created.
    ''' </summary>
    Public ReadOnly Property info As Long
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' The number of licensed users; this stand-in holds no licence.
    ''' </summary>
    Public ReadOnly Property LicensedUser As Long
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Writes the line to the log, here the console, which under the host is the server's output.
    ''' </summary>
    Public Sub logge(ByVal text As String)
        Console.WriteLine(text)
    End Sub
End Class
