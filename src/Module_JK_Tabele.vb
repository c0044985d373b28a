Imports System.Data.SqlClient

Module Module_JK_Tabele
    ''' <summary>
    ''' Cached connection to the database named by _Serwer_Baza. UstalConnection_Local opens it on
    ''' first use and replaces it when that name changes; every non-configuration call in this
    ''' module shares it.
    ''' </summary>
    Private Connection_Baza As SqlConnection
    ''' <summary>
    ''' Cached connection to the configuration catalog (_Serwer_Konfiguracja). It is shared by every
    ''' call made with _Czy_Konfiguracja = True and by the one-time table setup in
    ''' UstalConnection_Local.
    ''' </summary>
    Private Connection_Konfiguracja As SqlConnection
    ''' <summary>
    ''' One reusable command bound to Connection_Baza. Each execute method overwrites its
    ''' CommandText before running. Parameters added by the P1 methods stay attached until the next
    ''' Parameters.Clear.
    ''' </summary>
    Private Tabela_WykonajPolecenie_Baza_Command As SqlCommand
    ''' <summary>
    ''' Reusable command bound to Connection_Konfiguracja. It is rebuilt together with that
    ''' connection, so it always points at the current configuration connection.
    ''' </summary>
    Private Tabela_WykonajPolecenie_Konfiguracja_Command As SqlCommand

    ''' <summary>
    ''' Connection settings are read once from My.Settings when the module is first used. The Friend
    ''' ones can be changed by other code before the next connection is built.
    ''' </summary>
    Friend _Serwer As String = My.Settings.WS_Serwer
    Private _Serwer_Konfiguracja As String = My.Settings.WS_Serwer_Konfiguracja
    Friend _Serwer_Integrated_Security As Boolean = My.Settings.WS_Serwer_Integrated_Security
    Friend _Serwer_User As String = My.Settings.WS_Serwer_User
    Friend _Serwer_Haslo As String = My.Settings.WS_Serwer_Haslo

    ''' <summary>
    ''' Set to True only after both setup scripts in UstalConnection_Local succeed. Until then, each
    ''' call to UstalConnection_Local runs the setup again.
    ''' </summary>
    Private Czy_Jest_JK_Session As Boolean = False

    ''' <summary>
    ''' Catalog name for Connection_Baza. Oddaj_Nazwe_Pliku_Bazy_SQL assigns it. A new value makes
    ''' the next UstalConnection_Local(False) reopen the connection.
    ''' </summary>
    Public _Serwer_Baza As String

    Public Structure Tabela_Select_Local_DaneBaz_Class
        Dim Baz_Nazwa As String
        Dim Baz_NazwaBazy As String
        Dim Baz_NazwaSerwera As String
    End Structure

    ''' <summary>
    ''' Looks up one active row of CDN.Bazy by Baz_Nazwa in the configuration catalog. It uses its
    ''' own short-lived connection rather than the cached one. If nothing matches, Rows(0) throws.
    ''' The error is logged and stored in _Last_Error, and the default structure (all fields
    ''' Nothing) is returned.
    ''' </summary>
    Public Function Tabela_Select_Local_DaneBaz(ByVal _Baz_Nazwa As String) As Tabela_Select_Local_DaneBaz_Class
        Tabela_Select_Local_DaneBaz = Nothing
        Try
            Dim Dt_Dane As New DataTable
            Dim _tekst As String = ""

            ' IIf returns Object, so ToString is needed. With integrated security the user id and
            ' password from settings are left out of the string.
            _tekst = "Data Source=" & _Serwer & ";Initial Catalog=" & _Serwer_Konfiguracja & ";" & _
                     IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
            Using Connection_any = New SqlConnection(_tekst)
                Connection_any.Open()
                Dim Adapter_Select As New SqlDataAdapter
                Adapter_Select.SelectCommand = New SqlCommand("SELECT Baz_Nazwa, Baz_NazwaBazy, Baz_NazwaSerwera FROM CDN.Bazy " &
                                                               "WHERE (Baz_Nazwa = @Baz_Nazwa) AND (Baz_Nieaktywna = 0)", Connection_any)
                ' A Nothing name becomes an empty string, so the parameter always has a value and
                ' simply matches no row.
                Adapter_Select.SelectCommand.Parameters.AddWithValue("@Baz_Nazwa", If(_Baz_Nazwa, ""))
                Adapter_Select.Fill(Dt_Dane)
                Adapter_Select.Dispose()
                Connection_any.Close()
            End Using

            ' The columns are assigned to String fields through late-bound conversion. Only the
            ' first row is read, even if several active rows share the name.
            Tabela_Select_Local_DaneBaz = New Tabela_Select_Local_DaneBaz_Class With {
                .Baz_Nazwa = Dt_Dane.Rows(0)("Baz_Nazwa"),
                .Baz_NazwaBazy = Dt_Dane.Rows(0)("Baz_NazwaBazy"),
                .Baz_NazwaSerwera = Dt_Dane.Rows(0)("Baz_NazwaSerwera")
            }
            _Last_Error = _Odp_OK
        Catch ex As Exception
            Module1._writeFileLOG("Tabela_Select_Local_DaneBaz => " + ex.Message, _GarlaTo_WS_Optima)
            _Last_Error = Return_Blad(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds a SELECT from the given fragments and fills a DataTable on the cached connection
    ''' chosen by _Czy_Konfiguracja. It returns Nothing when the connection cannot be set up or the
    ''' query fails; the reason is in _Last_Error.
    ''' </summary>
    Public Function Tabela_Select_Local(_select As String, _from As String, ByVal _filtr As String, _sortuj As String, ByVal _Czy_Konfiguracja As Boolean, Optional _Od As Integer = 0, _
                                         Optional _Ile As Integer = 0) As DataTable
        Dim _WARUNEK_ILOSC As String = ""
        ' Paging is added only when _Od, _Ile and the sort text are all non-empty, because
        ' OFFSET/FETCH is valid only after ORDER BY. Example: _Od = 20, _Ile = 10, _sortuj = "A"
        ' gives "order by A OFFSET 20 ROWS FETCH NEXT 10 ROWS ONLY", which skips 20 rows and
        ' returns 10. With _Od = 0 no paging is added at all.
        If _Od <> 0 And _Ile <> 0 And _sortuj.Trim <> "" Then
            _WARUNEK_ILOSC = "  OFFSET  " & _Od & " ROWS  FETCH NEXT " & _Ile & " ROWS ONLY "
        End If
        Tabela_Select_Local = Nothing
        ' The connection must be ready before the adapter is built, because the adapter takes the
        ' cached connection object directly.
        _Last_Error = UstalConnection_Local(_Czy_Konfiguracja)
        If _Last_Error <> _Odp_OK Then
            Exit Function
        End If
        ' Empty filter or sort text drops the WHERE or ORDER BY keyword. Example: "A, B", "T", "",
        ' "A" yields "SELECT A, B FROM T order by A" followed by trailing spaces, which the server
        ' ignores.
        Dim _tekst As String = "SELECT " & _select.Trim & " FROM " & _from.Trim & IIf(_filtr.Trim <> "", " WHERE " & _filtr.Trim, "").ToString & _
                                IIf(_sortuj.Trim <> "", " order by " & _sortuj.Trim, "").ToString & " " & _WARUNEK_ILOSC
        Try
            Dim _Adapter_select As SqlDataAdapter
            If _Czy_Konfiguracja Then
                _Adapter_select = New SqlDataAdapter(_tekst, Connection_Konfiguracja)
            Else
                _Adapter_select = New SqlDataAdapter(_tekst, Connection_Baza)
            End If

            Dim _Dt As New DataTable
            _Adapter_select.Fill(_Dt)
            Tabela_Select_Local = _Dt
            _Last_Error = _Odp_OK
        Catch ex As Exception
            Module1._writeFileLOG("Tabela_Select_Local => " + ex.Message, _GarlaTo_WS_Optima)
            _Last_Error = Return_Blad(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs a statement on the shared command and returns ExecuteNonQuery's affected-row count. On
    ''' failure it returns -1. Statements that report no row count also return -1, so _Last_Error is
    ''' the reliable success signal.
    ''' </summary>
    Public Function Tabela_WykonajPolecenie_Local(TekstPolecenia As String, _Czy_Konfiguracja As Boolean) As Integer
        _Last_Error = UstalConnection_Local(_Czy_Konfiguracja)
        If _Last_Error <> _Odp_OK Then
            Return -1
        End If
        Try
            If _Czy_Konfiguracja Then
                Tabela_WykonajPolecenie_Konfiguracja_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_Local = Tabela_WykonajPolecenie_Konfiguracja_Command.ExecuteNonQuery
            Else
                Tabela_WykonajPolecenie_Baza_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_Local = Tabela_WykonajPolecenie_Baza_Command.ExecuteNonQuery
            End If
            _Last_Error = _Odp_OK
        Catch ex As Exception
            Module1._writeFileLOG("Tabela_WykonajPolecenie_Local => " + ex.Message, _GarlaTo_WS_Optima)
            _Last_Error = Module1.Return_Blad(ex.Message)
            Tabela_WykonajPolecenie_Local = -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of the first row. Nothing comes back both on failure and when the
    ''' query yields no rows, so callers tell these apart through _Last_Error.
    ''' </summary>
    Public Function Tabela_WykonajPolecenie_Scalar_Local(TekstPolecenia As String, _Czy_Konfiguracja As Boolean) As Object
        _Last_Error = UstalConnection_Local(_Czy_Konfiguracja)
        If _Last_Error <> _Odp_OK Then
            Return Nothing
        End If
        Try
            If _Czy_Konfiguracja Then
                Tabela_WykonajPolecenie_Konfiguracja_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_Scalar_Local = Tabela_WykonajPolecenie_Konfiguracja_Command.ExecuteScalar
            Else
                Tabela_WykonajPolecenie_Baza_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_Scalar_Local = Tabela_WykonajPolecenie_Baza_Command.ExecuteScalar
            End If
            _Last_Error = _Odp_OK
        Catch ex As Exception
            Module1._writeFileLOG("Tabela_WykonajPolecenie_Scalar_Local => " + ex.Message, _GarlaTo_WS_Optima)
            _Last_Error = Module1.Return_Blad(ex.Message)
            Tabela_WykonajPolecenie_Scalar_Local = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs a query and returns the rows as a DataTable typed as Object. On failure it returns
    ''' Nothing.
    ''' </summary>
    Public Function Tabela_WykonajPolecenie_ExecuteReader_Local(TekstPolecenia As String, _Czy_Konfiguracja As Boolean) As Object
        _Last_Error = UstalConnection_Local(_Czy_Konfiguracja)
        If _Last_Error <> _Odp_OK Then
            Return Nothing
        End If
        Try
            If _Czy_Konfiguracja Then
                Tabela_WykonajPolecenie_Konfiguracja_Command.CommandText = TekstPolecenia
                ' The function's return variable briefly holds the data reader, then is replaced
                ' by the filled DataTable. Callers therefore receive rows that no longer depend on
                ' the connection.
                Tabela_WykonajPolecenie_ExecuteReader_Local = Tabela_WykonajPolecenie_Konfiguracja_Command.ExecuteReader
            Else
                Tabela_WykonajPolecenie_Baza_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_ExecuteReader_Local = Tabela_WykonajPolecenie_Baza_Command.ExecuteReader
            End If
            Dim dt As New DataTable
            ' Load reads the whole result into memory here, so the reader is consumed before the
            ' method returns.
            dt.Load(Tabela_WykonajPolecenie_ExecuteReader_Local)

            Tabela_WykonajPolecenie_ExecuteReader_Local = dt
            _Last_Error = _Odp_OK
        Catch ex As Exception
            Module1._writeFileLOG("Tabela_WykonajPolecenie_ExecuteReader_Local => " + ex.Message, _GarlaTo_WS_Optima)
            _Last_Error = Module1.Return_Blad(ex.Message)
            Tabela_WykonajPolecenie_ExecuteReader_Local = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Executes a statement and reports the outcome as one of two caller-supplied texts.
    ''' _Message_Blad is returned both when the connection cannot be set up and when the statement
    ''' throws.
    ''' </summary>
    Public Function Tabela_WykonajPolecenie_Message_Local(TekstPolecenia As String, _Czy_Konfiguracja As Boolean, _Message_OK As String, _Message_Blad As String) As String
        _Last_Error = UstalConnection_Local(_Czy_Konfiguracja)
        If _Last_Error <> _Odp_OK Then
            Return _Message_Blad
        End If
        ' The success text is set before the Try, so it stays the result unless the Catch replaces
        ' it.
        Tabela_WykonajPolecenie_Message_Local = _Message_OK
        Try
            If _Czy_Konfiguracja Then
                Tabela_WykonajPolecenie_Konfiguracja_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_Konfiguracja_Command.ExecuteNonQuery()
            Else
                Tabela_WykonajPolecenie_Baza_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_Baza_Command.ExecuteNonQuery()
            End If
            _Last_Error = _Odp_OK
        Catch ex As Exception
            Module1._writeFileLOG("Tabela_WykonajPolecenie_Message_Local => " + ex.Message, _GarlaTo_WS_Optima)
            _Last_Error = Module1.Return_Blad(ex.Message)
            Tabela_WykonajPolecenie_Message_Local = _Message_Blad
        End Try
    End Function

    ''' <summary>
    ''' Executes a statement and returns an empty string on success or the exception text on
    ''' failure. A connection failure also returns an empty string, so only _Last_Error
    ''' distinguishes it from success.
    ''' </summary>
    Public Function Tabela_WykonajPolecenie_Message_Ex_Local(TekstPolecenia As String, _Czy_Konfiguracja As Boolean) As String
        Tabela_WykonajPolecenie_Message_Ex_Local = ""
        _Last_Error = UstalConnection_Local(_Czy_Konfiguracja)
        If _Last_Error <> _Odp_OK Then
            Return ""
        End If
        Try
            If _Czy_Konfiguracja Then
                Tabela_WykonajPolecenie_Konfiguracja_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_Konfiguracja_Command.ExecuteNonQuery()
            Else
                Tabela_WykonajPolecenie_Baza_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_Baza_Command.ExecuteNonQuery()
            End If
            _Last_Error = _Odp_OK
        Catch ex As Exception
            Module1._writeFileLOG("Tabela_WykonajPolecenie_Message_Ex_Local => " + ex.Message, _GarlaTo_WS_Optima)
            _Last_Error = Module1.Return_Blad(ex.Message)
            Tabela_WykonajPolecenie_Message_Ex_Local = ex.Message
        End Try
    End Function

    Public Function Tabela_WykonajPolecenie_P1_Local(TekstPolecenia As String, _Czy_Konfiguracja As Boolean, _P1_Text As String) As Integer
        _Last_Error = UstalConnection_Local(_Czy_Konfiguracja)
        If _Last_Error <> _Odp_OK Then
            Return -1
        End If
        Dim _P1 = New SqlParameter("@_P1_Text", SqlDbType.NText)
        _P1.Value = _P1_Text
        Try
            If _Czy_Konfiguracja Then
                Tabela_WykonajPolecenie_Konfiguracja_Command.CommandText = TekstPolecenia
                ' Clearing first keeps a parameter left on the shared command by an earlier P1
                ' call from being added twice. The new parameter is not removed afterwards.
                Tabela_WykonajPolecenie_Konfiguracja_Command.Parameters.Clear()
                Tabela_WykonajPolecenie_Konfiguracja_Command.Parameters.Add(_P1)
                Tabela_WykonajPolecenie_P1_Local = Tabela_WykonajPolecenie_Konfiguracja_Command.ExecuteNonQuery
            Else
                Tabela_WykonajPolecenie_Baza_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_Baza_Command.Parameters.Clear()
                Tabela_WykonajPolecenie_Baza_Command.Parameters.Add(_P1)
                Tabela_WykonajPolecenie_P1_Local = Tabela_WykonajPolecenie_Baza_Command.ExecuteNonQuery
            End If
            _Last_Error = _Odp_OK
        Catch ex As Exception
            Module1._writeFileLOG("Tabela_WykonajPolecenie_P1_Local => " + ex.Message, _GarlaTo_WS_Optima)
            _Last_Error = Module1.Return_Blad(ex.Message)
            Tabela_WykonajPolecenie_P1_Local = -1
        End Try
    End Function

    Public Function Tabela_Select_P1_Local(TekstPolecenia As String, _P1_Text As String) As DataTable
        _Last_Error = UstalConnection_Local(False)
        Tabela_WykonajPolecenie_Baza_Command.CommandText = TekstPolecenia
        Tabela_WykonajPolecenie_Baza_Command.Parameters.Clear()
        Tabela_WykonajPolecenie_Baza_Command.Parameters.AddWithValue("@_P1_Text", _P1_Text)
        Tabela_Select_P1_Local = New DataTable
        Try
            Tabela_Select_P1_Local.Load(Tabela_WykonajPolecenie_Baza_Command.ExecuteReader)
        Finally
            ' Finally clears the parameter even when the query throws, so later calls on the
            ' shared command start with an empty parameter list.
            Tabela_WykonajPolecenie_Baza_Command.Parameters.Clear()
        End Try
    End Function

    Public Function Tabela_Insert_Local(ByVal _tabela As String, ByVal _kolumny As String, ByVal _wartosci As String, ByVal _oddaj As String, ByVal _oddaj_ID As String, ByVal _Czy_Konfiguracja As Boolean) As Object

        _Last_Error = UstalConnection_Local(_Czy_Konfiguracja)
        If _Last_Error <> _Odp_OK Then
            Return Nothing
        End If
        Dim _tekst As String = "INSERT INTO " & _tabela.Trim & " (" & _kolumny.Trim & ") VALUES (" & _wartosci.Trim & "); " &
                               "SELECT " & _oddaj & " FROM " & _tabela & " WHERE " & _oddaj_ID & " = @@IDENTITY"
        Try
            If _Czy_Konfiguracja Then
                Tabela_WykonajPolecenie_Konfiguracja_Command.CommandText = _tekst
                Tabela_Insert_Local = Tabela_WykonajPolecenie_Konfiguracja_Command.ExecuteScalar
            Else
                Tabela_WykonajPolecenie_Baza_Command.CommandText = _tekst
                Tabela_Insert_Local = Tabela_WykonajPolecenie_Baza_Command.ExecuteScalar
            End If
            _Last_Error = _Odp_OK
        Catch ex As Exception
            ' The full query text is logged with the error message so the failing statement can be
            ' seen.
            Module1._writeFileLOG("Tabela_Insert_Local (zapytanie: " + _tekst + " )=> " + ex.Message, _GarlaTo_WS_Optima)
            _Last_Error = Module1.Return_Blad(ex.Message)
            Tabela_Insert_Local = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ensures the cached connection and command for the requested target exist and point at the
    ''' currently configured catalog. On the first successful pass it also creates the JK_Session
    ''' and JK_WSDL2_result tables if they are missing. It returns _Odp_OK, or the Return_Blad text
    ''' when opening a connection fails.
    ''' </summary>
    Public Function UstalConnection_Local(ByVal _Konfiguracja As Boolean) As String
        Try
            If _Konfiguracja Then
                ' A reopen happens only when the object is Nothing or its catalog differs from the
                ' setting. A connection that is not Nothing stays in use as long as its Database
                ' name matches the setting.
                If IsNothing(Connection_Konfiguracja) Then
                    Dim _tekst As String = "Data Source=" + _Serwer + ";Initial Catalog=" + _Serwer_Konfiguracja + ";" +
                                        IIf(_Serwer_Integrated_Security, "Integrated Security=true", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
                    Connection_Konfiguracja = New SqlConnection(_tekst)
                    Connection_Konfiguracja.Open()
                    Tabela_WykonajPolecenie_Konfiguracja_Command = New SqlCommand With {
                        .Connection = Connection_Konfiguracja,
                        .CommandTimeout = 15,
                        .CommandType = CommandType.Text
                    }
                Else
                    ' Czy ta sama konfiguracja
                    If Connection_Konfiguracja.Database <> _Serwer_Konfiguracja Then
                        ' A catalog change closes the old connection, ignoring any error from
                        ' Close. A new connection and command replace both cached objects.
                        Dim _tekst As String = "Data Source=" + _Serwer + ";Initial Catalog=" + _Serwer_Konfiguracja + ";" +
                                        IIf(_Serwer_Integrated_Security, "Integrated Security=true", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
                        Try
                            Connection_Konfiguracja.Close()
                        Catch ex As Exception
                        End Try
                        Connection_Konfiguracja = New SqlConnection(_tekst)
                        Connection_Konfiguracja.Open()
                        Tabela_WykonajPolecenie_Konfiguracja_Command = New SqlCommand With {
                            .Connection = Connection_Konfiguracja,
                            .CommandTimeout = 15,
                            .CommandType = CommandType.Text
                        }

                    End If
                End If

            Else
                ' Same lazy-open-or-reopen logic for the database connection. Here the catalog
                ' comes from _Serwer_Baza, which Oddaj_Nazwe_Pliku_Bazy_SQL can change between
                ' calls.
                If IsNothing(Connection_Baza) Then
                    Dim _tekst As String = "Data Source=" + _Serwer + ";Initial Catalog=" + _Serwer_Baza + ";" +
                                        IIf(_Serwer_Integrated_Security, "Integrated Security=true", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
                    Connection_Baza = New SqlConnection(_tekst)
                    Connection_Baza.Open()
                    Tabela_WykonajPolecenie_Baza_Command = New SqlCommand With {
                        .Connection = Connection_Baza,
                        .CommandTimeout = 15,
                        .CommandType = CommandType.Text
                    }
                Else
                    ' Czy ta sama baza
                    If Connection_Baza.Database <> _Serwer_Baza Then
                        Dim _tekst As String = "Data Source=" + _Serwer + ";Initial Catalog=" + _Serwer_Baza + ";" +
                                        IIf(_Serwer_Integrated_Security, "Integrated Security=true", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
                        Try
                            Connection_Baza.Close()
                        Catch ex As Exception
                        End Try
                        Connection_Baza = New SqlConnection(_tekst)
                        Connection_Baza.Open()
                        Tabela_WykonajPolecenie_Baza_Command = New SqlCommand With {
                            .Connection = Connection_Baza,
                            .CommandTimeout = 15,
                            .CommandType = CommandType.Text
                        }
                    End If
                End If
            End If
            'dodanie tabel systemowych SOLLAZO w konfigu, jesli nie ma...
            If Not Czy_Jest_JK_Session Then
                ' The setup needs the configuration connection even when only the database target
                ' was requested, so it is opened here if absent. Close on the freshly created
                ' connection does nothing.
                If IsNothing(Connection_Konfiguracja) Then
                    Dim _tekst As String = "Data Source=" + _Serwer + ";Initial Catalog=" + _Serwer_Konfiguracja + ";" +
                                        IIf(_Serwer_Integrated_Security, "Integrated Security=true", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
                    Connection_Konfiguracja = New SqlConnection(_tekst)
                    Try
                        Connection_Konfiguracja.Close()
                    Catch ex As Exception
                    End Try
                    Connection_Konfiguracja.Open()
                    Tabela_WykonajPolecenie_Konfiguracja_Command = New SqlCommand With {
                        .Connection = Connection_Konfiguracja,
                        .CommandTimeout = 15,
                        .CommandType = CommandType.Text
                    }
                End If
                ' Errors in the setup scripts are swallowed, so connection setup still reports
                ' success. Because the flag stays False, the scripts are attempted again on the
                ' next call. This includes the case where the database command has not been
                ' created yet.
                Try
                    Dim _SQL As String = ""
                    'nowa tabela JK_Session
                    _SQL = ""
                    ' The IF NOT EXISTS check against sys.objects makes the script a no-op when
                    ' the table already exists, so repeating it is harmless.
                    _SQL += "IF not EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[JK_Session]') AND type in (N'U'))" & vbNewLine
                    _SQL += "begin" & vbNewLine
                    _SQL += "SET ANSI_NULLS ON" & vbNewLine
                    _SQL += "SET QUOTED_IDENTIFIER ON" & vbNewLine
                    _SQL += "CREATE TABLE [dbo].[JK_Session](" & vbNewLine
                    _SQL += "[JK_Session_ID] [int] IDENTITY(1,1) NOT NULL," & vbNewLine
                    _SQL += "[JK_Session_User] [nvarchar](50) NOT NULL," & vbNewLine
                    _SQL += "[JK_Session_Baza] [nvarchar](50) NOT NULL," & vbNewLine
                    _SQL += "[JK_Session_Pass] [nvarchar](50) NULL," & vbNewLine
                    _SQL += "[JK_Session_KEY] [nvarchar](max) NOT NULL," & vbNewLine
                    _SQL += "[JK_Session_Date] [nvarchar](50) NOT NULL," & vbNewLine
                    _SQL += "[JK_Session_Time] [nvarchar](50) NOT NULL," & vbNewLine
                    _SQL += "[JK_Session_Arch] [bit] NOT NULL," & vbNewLine
                    _SQL += "CONSTRAINT [PK_JK_Session] PRIMARY KEY CLUSTERED " & vbNewLine
                    _SQL += "(" & vbNewLine
                    _SQL += "[JK_Session_ID] Asc" & vbNewLine
                    _SQL += ")WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]" & vbNewLine
                    _SQL += ") ON [PRIMARY]" & vbNewLine
                    _SQL += "end" & vbNewLine
                    ' JK_Session is created in the configuration catalog.
                    Tabela_WykonajPolecenie_Konfiguracja_Command.CommandText = _SQL
                    Tabela_WykonajPolecenie_Konfiguracja_Command.ExecuteNonQuery()
                    '
                    _SQL = ""
                    'nowa tabela JK_WSDL2_result
                    _SQL += "IF not EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[JK_WSDL2_result]') AND type in (N'U'))" & vbNewLine
                    _SQL += "begin" & vbNewLine
                    _SQL += "SET ANSI_NULLS ON" & vbNewLine
                    _SQL += "SET QUOTED_IDENTIFIER ON" & vbNewLine
                    _SQL += "CREATE TABLE [dbo].[JK_WSDL2_result](" & vbNewLine
                    _SQL += "[JK_WSDL2_result_ID] [int] IDENTITY(1,1) NOT NULL," & vbNewLine
                    _SQL += "[JK_WSDL2_result_DocType] [int] NOT NULL," & vbNewLine
                    _SQL += "[JK_WSDL2_result_DocID] [nvarchar](50) NOT NULL," & vbNewLine
                    _SQL += "[JK_WSDL2_result_RelatedDocId] [nvarchar](50) NOT NULL," & vbNewLine
                    _SQL += "[JK_WSDL2_result_DocNumber] [nvarchar](50) NULL," & vbNewLine
                    _SQL += "[JK_WSDL2_result_ClientCode] [int] NOT NULL," & vbNewLine
                    _SQL += "[JK_WSDL2_result_errorText] [nvarchar](max) NOT NULL," & vbNewLine
                    _SQL += "CONSTRAINT [PK_JK_WSDL2_result] PRIMARY KEY CLUSTERED " & vbNewLine
                    _SQL += "(" & vbNewLine
                    _SQL += "[JK_WSDL2_result_ID] Asc" & vbNewLine
                    _SQL += ")WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]" & vbNewLine
                    _SQL += ") ON [PRIMARY]" & vbNewLine
                    _SQL += "end" & vbNewLine
                    ' JK_WSDL2_result is created through the database command, so it lands in the
                    ' catalog currently named by _Serwer_Baza, not in the configuration catalog.
                    Tabela_WykonajPolecenie_Baza_Command.CommandText = _SQL
                    Tabela_WykonajPolecenie_Baza_Command.ExecuteNonQuery()

                    ' Reached only when both scripts ran without an exception. From this point no
                    ' later call runs the table setup again.
                    Czy_Jest_JK_Session = True
                Catch ex As Exception
                End Try
            End If
            UstalConnection_Local = _Odp_OK
        Catch ex As Exception
            Module1._writeFileLOG("UstalConnection_Local => " + ex.Message, _GarlaTo_WS_Optima)
            UstalConnection_Local = Module1.Return_Blad(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Finds the active CDN.Bazy row for _Baza in the configuration catalog and derives a catalog
    ''' name from its Baz_Dostep text. It stores that name in _Serwer_Baza and returns it. If no row
    ''' matches, it returns _Baza unchanged and leaves _Serwer_Baza as it was.
    ''' </summary>
    Public Function Oddaj_Nazwe_Pliku_Bazy_SQL(ByVal _Baza As String) As String
        Dim _tekst As String = "Data Source=" + _Serwer + ";Initial Catalog=" + _Serwer_Konfiguracja + ";" +
                                            IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
        ' A separate connection is used, so the cached configuration connection and its command
        ' are left untouched. Close on the new, unopened connection does nothing.
        Dim Connection_any As New SqlConnection(_tekst)
        Try
            Connection_any.Close()
        Catch ex As Exception
        End Try
        Connection_any.Open()

        Dim Command As New SqlCommand With {
            .Connection = Connection_any,
            .CommandTimeout = 15,
            .CommandType = CommandType.Text
        }
        Dim _Tekst_Insert As String
        _Tekst_Insert = "SELECT Baz_Dostep FROM CDN.Bazy " &
                        "WHERE (Baz_Nazwa = @Baza) and Baz_Nieaktywna = 0 "

        Dim adapter As New SqlDataAdapter(_Tekst_Insert, Connection_any)
        adapter.SelectCommand.Parameters.AddWithValue("@Baza", If(_Baza, ""))
        Dim dt As New DataTable
        adapter.Fill(dt)
        Connection_any.Close()
        If dt.Rows.Count > 0 Then
            ' Takes the Baz_Dostep text before the first comma, then drops its first four
            ' characters. Example: "abcdWORK,xyz" becomes "abcdWORK" and then "WORK".
            _Serwer_Baza = Mid(dt.Rows(0)("Baz_Dostep"), 1, InStr(dt.Rows(0)("Baz_Dostep"), ",") - 1)
            _Serwer_Baza = Mid(_Serwer_Baza, 5)
            ' Assigning _Serwer_Baza here makes the next database-side call reopen Connection_Baza
            ' against this catalog.
            Return _Serwer_Baza
        Else
            Return _Baza
        End If
    End Function

End Module
