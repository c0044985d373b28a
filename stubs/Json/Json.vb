' Stand-in for the System.Net.Json library (no registry serves it): JsonTextParser.Parse reads the text with Newtonsoft.Json's
' JsonTextReader and builds the value types below, whose type names Module1.dekoduj_dane2 tests (GetType.Name). A JSON null
' becomes a JsonBooleanValue without a value (the one case dekoduj_dane2 checks for Nothing). Invalid JSON throws.
Imports Newtonsoft.Json

Namespace System.Net.Json

    Public Class JsonObject
        Public Property Name As String = ""
    End Class

    Public Class JsonStringValue
        Inherits JsonObject
        Public Property Value As String
    End Class

    Public Class JsonNumericValue
        Inherits JsonObject
        Public Property Value As Double
    End Class

    Public Class JsonBooleanValue
        Inherits JsonObject
        Public Property Value As Boolean?
    End Class

    ''' <summary>Items in their order; counted, indexed from 0 and enumerable.</summary>
    Public MustInherit Class JsonCollection
        Inherits JsonObject
        Implements IEnumerable
        Private _Elementy As New List(Of JsonObject)

        Public Sub Add(item As JsonObject)
            _Elementy.Add(item)
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As JsonObject
            Get
                Return _Elementy(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _Elementy.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _Elementy.GetEnumerator()
        End Function
    End Class

    Public Class JsonArrayCollection
        Inherits JsonCollection
    End Class

    Public Class JsonObjectCollection
        Inherits JsonCollection
    End Class

    Public Class JsonTextParser
        ''' <summary>
        ''' Reads the text token by token with Newtonsoft.Json's reader, so that the pairs of an object keep their order and
        ''' a name given twice stays twice (the callers read the pairs as a sequence of steps). Dates stay text, as written.
        ''' </summary>
        Public Function Parse(json As String) As JsonObject
            Dim _Czytnik As New JsonTextReader(New IO.StringReader(json)) With {.DateParseHandling = DateParseHandling.None}
            Dim _Wynik As JsonObject = Czytaj(Dalej(_Czytnik), "")
            If _Czytnik.Read() Then Throw New JsonReaderException("Nadmiarowy tekst po danych JSON (pozycja " & _Czytnik.LinePosition & ").")
            Return _Wynik
        End Function

        Private Function Dalej(_Czytnik As JsonTextReader) As JsonTextReader
            If Not _Czytnik.Read() Then Throw New JsonReaderException("Niespodziewany koniec danych JSON.")
            Return _Czytnik
        End Function

        Private Function Czytaj(_Czytnik As JsonTextReader, _Nazwa As String) As JsonObject
            Dim _Wynik As JsonObject
            Select Case _Czytnik.TokenType
                Case JsonToken.StartObject, JsonToken.StartArray
                    Dim _Kolekcja As JsonCollection = If(_Czytnik.TokenType = JsonToken.StartObject, New JsonObjectCollection, CType(New JsonArrayCollection, JsonCollection))
                    Do While Dalej(_Czytnik).TokenType <> JsonToken.EndObject AndAlso _Czytnik.TokenType <> JsonToken.EndArray
                        Dim _Klucz As String = ""
                        If _Czytnik.TokenType = JsonToken.PropertyName Then _Klucz = _Czytnik.Value : Dalej(_Czytnik)
                        _Kolekcja.Add(Czytaj(_Czytnik, _Klucz))
                    Loop
                    _Wynik = _Kolekcja
                Case JsonToken.Integer, JsonToken.Float
                    _Wynik = New JsonNumericValue With {.Value = Convert.ToDouble(_Czytnik.Value)}
                Case JsonToken.Boolean
                    _Wynik = New JsonBooleanValue With {.Value = _Czytnik.Value}
                Case JsonToken.Null
                    _Wynik = New JsonBooleanValue
                Case JsonToken.String
                    _Wynik = New JsonStringValue With {.Value = _Czytnik.Value}
                Case Else
                    Throw New JsonReaderException("Nieobsługiwany element JSON: " & _Czytnik.TokenType.ToString() & ".")
            End Select
            _Wynik.Name = _Nazwa
            Return _Wynik
        End Function
    End Class

End Namespace
