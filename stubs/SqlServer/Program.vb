' Stand-in for SQL Server (not the real product): the program — reads its settings (SqlServer.ini beside it), the column
' spellings of the schema files (db/*.sql beside it), listens on 127.0.0.1 and serves each TDS connection on its own thread.
Module Program
    Public Ustawienia As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"Port", "14330"}, {"PG", "Host=127.0.0.1;Username=milatia;Password=milatia"}, {"Baza_Domyslna", "CDN_DEMO"},
        {"Log", "SqlServer.log"}, {"Log_Wszystko", "0"}}
    ' lower-case identifier -> its spelling in the schema files (the first one with a capital letter, else the first)
    Public Pisownia As New Dictionary(Of String, String)
    Private ReadOnly Blokada As New Object

    Sub Main()
        Dim folder = AppContext.BaseDirectory
        If File.Exists(Path.Combine(folder, "SqlServer.ini")) Then
            For Each linia In File.ReadAllLines(Path.Combine(folder, "SqlServer.ini"))
                Dim i = linia.IndexOf("="c)
                If i > 0 AndAlso Not linia.StartsWith("#") Then Ustawienia(linia.Substring(0, i).Trim) = linia.Substring(i + 1).Trim
            Next
        End If
        If Directory.Exists(Path.Combine(folder, "db")) Then
            For Each plik In Directory.GetFiles(Path.Combine(folder, "db"), "*.sql")
                For Each m As Match In Regex.Matches(File.ReadAllText(plik), "[\p{L}_][\p{L}\d_]*")
                    Dim k = m.Value.ToLowerInvariant
                    If Not Pisownia.ContainsKey(k) OrElse Pisownia(k) = k Then Pisownia(k) = m.Value
                Next
            Next
        End If
        Dim sluchacz As New TcpListener(IPAddress.Loopback, CInt(Ustawienia("Port")))
        sluchacz.Start()
        Loguj("listening on 127.0.0.1:" & Ustawienia("Port"))
        Dim nr = 50
        Do
            Dim klient = sluchacz.AcceptTcpClient()
            nr += 1
            Dim p As New Polaczenie(klient, nr)
            Dim watek As New Thread(AddressOf p.Obsluz) With {.IsBackground = True}
            watek.Start()
        Loop
    End Sub

    Public Sub Loguj(tekst As String)
        Dim linia = Now.ToString("yyyy-MM-dd HH:mm:ss.fff ") & tekst
        SyncLock Blokada
            Console.Error.WriteLine(linia)
            File.AppendAllText(Path.Combine(AppContext.BaseDirectory, Ustawienia("Log")), linia & vbLf)
        End SyncLock
    End Sub
End Module
