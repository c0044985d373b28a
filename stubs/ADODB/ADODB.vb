' Stand-in for ADODB (COM, not on Mono): the Recordset the code opens over the ERP session's connection, filters and reads
' with GetRows, and the Connection whose ConnectionString it reads. The SQL runs through SqlClient (an OLE DB "Provider=" part
' of the connection string is dropped).
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Namespace ADODB

    Public Class Connection
        Public Property ConnectionString As String
    End Class

    ''' <summary>What CreateObject("ADODB.Recordset") gives; the code casts it to RecordsetClass, so it is one.</summary>
    Public Class Recordset
        Inherits RecordsetClass
    End Class

    Public Class RecordsetClass
        Private _Tabela As New DataTable
        Private _Widok As New DataView(_Tabela)
        Private _Pozycja As Integer

        Public Sub New()
        End Sub

        ''' <summary>A recordset over rows already at hand (the ERP stand-in's relation rows).</summary>
        Public Sub New(Tabela As DataTable)
            _Tabela = Tabela
            _Widok = New DataView(Tabela)
        End Sub

        ''' <summary>Runs the SQL text Source on ActiveConnection (a Connection or a connection string); cursor and lock types are not used.</summary>
        Public Sub Open(Source As String, ActiveConnection As Object, Optional CursorType As Integer = -1, Optional LockType As Integer = -1, Optional Options As Integer = -1)
            Dim _Polaczenie As String = If(TypeOf ActiveConnection Is String, ActiveConnection, ActiveConnection.ConnectionString)
            Using _Adapter As New SqlDataAdapter(Source, Regex.Replace(_Polaczenie, "(?i)provider\s*=[^;]*;?", ""))
                _Tabela = New DataTable
                _Adapter.Fill(_Tabela)
            End Using
            _Widok = New DataView(_Tabela)
            _Pozycja = 0
        End Sub

        ''' <summary>Criteria as in "col = 5 and col2 = 7"; anything else than text clears the filter. Moves to the first row.</summary>
        Public Property Filter As Object
            Get
                Return _Widok.RowFilter
            End Get
            Set(value As Object)
                _Widok.RowFilter = If(TypeOf value Is String, value, "")
                _Pozycja = 0
            End Set
        End Property

        Public Sub MoveLast()
            If _Widok.Count = 0 Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
            _Pozycja = _Widok.Count - 1
        End Sub

        ''' <summary>Rows from the current one on (all of them for Rows = -1) as an array indexed (field, row); moves past them.</summary>
        Public Function GetRows(Optional Rows As Integer = -1) As Object
            Dim _Ile As Integer = _Widok.Count - _Pozycja
            If Rows >= 0 AndAlso Rows < _Ile Then _Ile = Rows
            Dim _Wynik(_Tabela.Columns.Count - 1, _Ile - 1) As Object
            For _w As Integer = 0 To _Ile - 1
                For _k As Integer = 0 To _Tabela.Columns.Count - 1
                    _Wynik(_k, _w) = _Widok(_Pozycja + _w)(_k)
                Next
            Next
            _Pozycja += _Ile
            Return _Wynik
        End Function
    End Class

End Namespace
