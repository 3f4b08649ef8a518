' Stand-in for Jayrock's JsonObject, written from the project's callers; not the real Jayrock.
Namespace Jayrock.Json
    ''' <summary>A JSON object: keys keep their insertion order; a missing key reads as Nothing.</summary>
    Public Class JsonObject
        Inherits System.Collections.Specialized.OrderedDictionary

        Public Sub New()
        End Sub

        Public Sub New(ByVal members As IDictionary)
            For Each e As DictionaryEntry In members
                Put(e.Key, e.Value)
            Next
        End Sub

        ' Hides the positional Item(Integer) of OrderedDictionary: keys are always looked up by value.
        Default Public Shadows Property Item(ByVal key As Object) As Object
            Get
                Return MyBase.Item(key)
            End Get
            Set(ByVal value As Object)
                MyBase.Item(key) = value
            End Set
        End Property

        Public Sub Put(ByVal name As Object, ByVal value As Object)
            MyBase.Item(name) = value
        End Sub

        Public Function GetNamesArray() As JsonArray
            Return New JsonArray(Keys)
        End Function

        Public Overrides Function ToString() As String
            Return Conversion.JsonConvert.Export(Me)
        End Function
    End Class
End Namespace
