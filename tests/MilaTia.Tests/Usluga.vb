Imports System.Net
Imports System.Collections.Specialized
Imports System.Diagnostics

''' <summary>The running service (./start.sh) and its stand-in databases, as the tests reach them.</summary>
Public Module Usluga
    Public Const Adres As String = "http://127.0.0.1:18080/MilaTia.asmx/"

    ''' <summary>POSTs form fields to a web method, as the service's users do, and gives the answer's text.</summary>
    Public Function Wywolaj(metoda As String, ParamArray pola() As String) As String
        Dim form As New NameValueCollection
        For i = 0 To pola.Length - 1 Step 2
            form.Add(pola(i), pola(i + 1))
        Next
        Using wc As New WebClient
            wc.Encoding = Text.Encoding.UTF8
            Try
                Return Text.Encoding.UTF8.GetString(wc.UploadValues(Adres & metoda, "POST", form))
            Catch ex As WebException When ex.Response IsNot Nothing
                Using r As New IO.StreamReader(ex.Response.GetResponseStream())
                    Return r.ReadToEnd()
                End Using
            End Try
        End Using
    End Function

    Private _klucz As String

    ''' <summary>A session key of the operator that the ERP stand-in accepts, taken once for the run.</summary>
    Public Function Klucz() As String
        If _klucz Is Nothing Then
            Dim odp = Tekst(Wywolaj("JK_Login", "_Baza", "DEMO", "_User", "ADMIN", "_Pass", "admin123"))
            _klucz = Text.RegularExpressions.Regex.Match(odp, """key"":""([0-9a-f]{64})""").Groups(1).Value
            Assert.True(_klucz <> "", odp)
        End If
        Return _klucz
    End Function

    ''' <summary>A SOAP 1.1 call that sends only the given fields (the others are left out, as a SOAP caller may), giving the result's text.</summary>
    Public Function WywolajSOAP(metoda As String, ParamArray pola() As String) As String
        Dim cialo As New Text.StringBuilder
        For i = 0 To pola.Length - 1 Step 2
            cialo.Append(New Xml.Linq.XElement(Xml.Linq.XName.Get(pola(i), "MilaTia"), pola(i + 1)).ToString)
        Next
        Using wc As New WebClient
            wc.Encoding = Text.Encoding.UTF8
            wc.Headers("Content-Type") = "text/xml; charset=utf-8"
            wc.Headers("SOAPAction") = """MilaTia/" & metoda & """"
            Try
                Dim odp = wc.UploadString(Adres.TrimEnd("/"c), "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><" &
                                          metoda & " xmlns=""MilaTia"">" & cialo.ToString & "</" & metoda & "></soap:Body></soap:Envelope>")
                Return Xml.Linq.XDocument.Parse(odp).Descendants(Xml.Linq.XName.Get(metoda & "Result", "MilaTia")).First.Value
            Catch ex As WebException When ex.Response IsNot Nothing
                Using r As New IO.StreamReader(ex.Response.GetResponseStream())
                    Return r.ReadToEnd()
                End Using
            End Try
        End Using
    End Function

    ''' <summary>A JSON answer read as JSON (it must be valid JSON).</summary>
    Public Function Json(odpowiedz As String) As Object
        Return New Web.Script.Serialization.JavaScriptSerializer().DeserializeObject(odpowiedz)
    End Function

    ''' <summary>The text of a SOAP/HTTP answer: the string inside &lt;string&gt;, or the whole body of a JSON twin.</summary>
    Public Function Tekst(odpowiedz As String) As String
        If Not odpowiedz.StartsWith("<?xml") Then Return odpowiedz
        Return Xml.Linq.XDocument.Parse(odpowiedz).Root.Value
    End Function

    ''' <summary>Runs SQL in a stand-in database (cdn_knf_www, cdn_demo) through psql and gives its output.</summary>
    Public Function Sql(baza As String, polecenie As String) As String
        Dim p As New ProcessStartInfo("psql", "-h 127.0.0.1 -U milatia -d " & baza & " -v ON_ERROR_STOP=1 -qAt -f -")
        p.EnvironmentVariables("PGPASSWORD") = "milatia"
        p.UseShellExecute = False
        p.RedirectStandardInput = True
        p.RedirectStandardOutput = True
        p.RedirectStandardError = True
        Using pr = Process.Start(p)
            pr.StandardInput.Write(polecenie)
            pr.StandardInput.Close()
            Dim wynik = pr.StandardOutput.ReadToEnd()
            Dim bledy = pr.StandardError.ReadToEnd()
            pr.WaitForExit()
            If pr.ExitCode <> 0 Then Throw New Exception(bledy)
            Return wynik.Trim()
        End Using
    End Function
End Module
