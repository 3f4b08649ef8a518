' Stand-in for Jayrock's JsonArray, written from the project's callers; not the real Jayrock.
Namespace Jayrock.Json
    ''' <summary>A JSON array: a list of values read by index.</summary>
    Public Class JsonArray
        Inherits CollectionBase

        Public Sub New()
        End Sub

        Public Sub New(ByVal values As ICollection)
            InnerList.AddRange(values)
        End Sub

        Default Public Property Item(ByVal index As Integer) As Object
            Get
                Return InnerList(index)
            End Get
            Set(ByVal value As Object)
                InnerList(index) = value
            End Set
        End Property

        Public Sub Put(ByVal value As Object)
            InnerList.Add(value)
        End Sub

        Public Function Add(ByVal value As Object) As Integer
            Return InnerList.Add(value)
        End Function

        Public ReadOnly Property Length() As Integer
            Get
                Return InnerList.Count
            End Get
        End Property

        ''' <summary>
        ''' An index outside the array throws ArgumentOutOfRangeException in this stub, unlike
        ''' Jayrock, whose GetValue returns null for it.
        ''' </summary>
        Public Function GetValue(ByVal index As Integer) As Object
            Return InnerList(index)
        End Function

        Public Overrides Function ToString() As String
            Return Conversion.JsonConvert.Export(Me)
        End Function
    End Class
End Namespace
