Public Module Module_JK_Funkcje

    ''' <summary>
    ''' Empty hook (a place for a breakpoint); it does nothing.
    ''' </summary>
    Public Sub oo()
    End Sub

    Public Function JK_MIN(ByVal _a As Double, ByVal _b As Double) As Double
        Return Math.Min(_a, _b)
    End Function

    ''' <summary>
    ''' "" for an empty text, otherwise the text followed by _Separator (when _Dodaj_Separator), so that a list of SQL
    ''' pieces is built as JK_Czy_Puste(_SQL, " union all ", True) &amp; piece without a separator in front of the first one.
    ''' </summary>
    Public Function JK_Czy_Puste(ByVal _Tekst As String, ByVal _Separator As String, ByVal _Dodaj_Separator As Boolean) As String
        If Trim(_Tekst) = "" Then Return ""
        Return _Tekst & IIf(_Dodaj_Separator, _Separator, "")
    End Function

    ''' <summary>
    ''' Debug marker: writes the place to the debug output; it does not change the flow.
    ''' </summary>
    Public Sub JK_Stop(ByVal _Miejsce As String)
        Debug.WriteLine("JK_Stop: " & _Miejsce)
    End Sub

    ''' <summary>
    ''' A date as a Clarion day number: days since 28-12-1800 (so 29-12-1800 is 1).
    ''' </summary>
    Public Function JK_Data_to_Data_Clarion(ByVal _Data As Date) As Integer
        Return (_Data.Date - New Date(1800, 12, 28)).Days
    End Function

End Module
