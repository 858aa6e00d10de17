' Stand-in for the portal server behind Z-PORTAL_GAW_URL, which cannot be had here. It listens on
' a loopback port and answers each gaws_ftransonline_Run SOAP request, the hand-built envelope and
' the proxy's alike, by its pTICKET: "OK|OK|badge" when the badge stands in the badges file,
' "OK|KO|" when it does not, followed by "|set relays|..." when the badge's line carries it.
' A request that is not well-formed XML gets a SOAP fault with status 500, as a real server answers.
' A line of the badges file is a badge, or a badge, "|" and its relay entries, such as
' 12345|0001_2_5_1.
'
' Usage: Portal port badges-file
Imports System.IO
Imports System.Net
Imports System.Text

Public Module Program

    Public Sub Main(ByVal args() As String)
        Dim Ascolto As New HttpListener
        Ascolto.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        Ascolto.Start()
        Console.WriteLine("Portal stand-in on port " & args(0))
        While True
            Dim Contesto As HttpListenerContext = Ascolto.GetContext()
            Dim Richiesta As String = New StreamReader(Contesto.Request.InputStream).ReadToEnd()
            Dim Corpo As String
            Try
                Dim Risposta As String = Rispondi(Richiesta, args(1))
                Console.WriteLine(Biglietto(Richiesta) & " -> " & Risposta)
                Corpo = "<gaws_ftransonline_RunResponse xmlns=""http://gaws_ftransonline.ws.localhost/""><return>" & System.Security.SecurityElement.Escape(Risposta) & "</return></gaws_ftransonline_RunResponse>"
            Catch ex As XmlException
                Console.WriteLine("Malformed request: " & ex.Message)
                Contesto.Response.StatusCode = 500
                Corpo = "<soap:Fault><faultcode>soap:Client</faultcode><faultstring>" & System.Security.SecurityElement.Escape(ex.Message) & "</faultstring></soap:Fault>"
            End Try
            Dim Dati() As Byte = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" _
                & Corpo & "</soap:Body></soap:Envelope>")
            Contesto.Response.ContentType = "text/xml; charset=utf-8"
            Contesto.Response.ContentLength64 = Dati.Length
            Contesto.Response.OutputStream.Write(Dati, 0, Dati.Length)
            Contesto.Response.Close()
        End While
    End Sub

    ''' <summary>
    ''' The portal's answer to one request, read from the badges file at every call.
    ''' </summary>
    Public Function Rispondi(ByVal Richiesta As String, ByVal FileBadge As String) As String
        Dim Badge As String = Biglietto(Richiesta)
        For Each Riga As String In File.ReadAllLines(FileBadge)
            Dim Parti() As String = Riga.Split(New Char() {"|"c}, 2)
            If Badge <> "" AndAlso Parti(0).Trim() = Badge Then
                Return "OK|OK|" & Badge & If(Parti.Length > 1, "|set relays|" & Parti(1).Trim(), "")
            End If
        Next
        Return "OK|KO|"
    End Function

    ''' <summary>
    ''' The text of the request's pTICKET element, "" when it has none.
    ''' </summary>
    Private Function Biglietto(ByVal Richiesta As String) As String
        Dim Documento As New XmlDocument
        Documento.LoadXml(Richiesta)
        Dim Nodo As XmlNode = Documento.SelectSingleNode("//*[local-name()='pTICKET']")
        Return If(Nodo Is Nothing, "", Nodo.InnerText)
    End Function

End Module
