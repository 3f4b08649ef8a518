' Stand-in for Jayrock's JsonConvert, written from the project's callers; not the real Jayrock.
' Parsing is done by Newtonsoft.Json; numbers come back as Long, or as Decimal when they have a
' fraction or exceed Long, so every digit is kept.
Imports NJ = Newtonsoft.Json

Namespace Jayrock.Json.Conversion
    Public NotInheritable Class JsonConvert
        Private Sub New()
        End Sub

        ''' <summary>Parses JSON text: objects → JsonObject, arrays → JsonArray, null → Nothing.</summary>
        Public Shared Function Import(ByVal text As String) As Object
            Dim r As New NJ.JsonTextReader(New IO.StringReader(text))
            r.DateParseHandling = NJ.DateParseHandling.None
            r.FloatParseHandling = NJ.FloatParseHandling.Decimal
            r.Read()
            Return ReadValue(r)
        End Function

        Private Shared Function ReadValue(ByVal r As NJ.JsonTextReader) As Object
            Select Case r.TokenType
                Case NJ.JsonToken.StartObject
                    Dim o As New JsonObject
                    While r.Read() AndAlso r.TokenType <> NJ.JsonToken.EndObject
                        Dim name As String = CStr(r.Value)
                        r.Read()
                        o.Put(name, ReadValue(r))
                    End While
                    Return o
                Case NJ.JsonToken.StartArray
                    Dim a As New JsonArray
                    While r.Read() AndAlso r.TokenType <> NJ.JsonToken.EndArray
                        a.Put(ReadValue(r))
                    End While
                    Return a
                ' Numbers are returned here as Long or Decimal, whereas Jayrock's own Import gives
                ' them as JsonNumber values.
                Case NJ.JsonToken.Integer
                    If TypeOf r.Value Is Long Then Return r.Value
                    Return Decimal.Parse(r.Value.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture)
                Case NJ.JsonToken.Null, NJ.JsonToken.Undefined
                    Return Nothing
            End Select
            Return r.Value
        End Function

        ''' <summary>Compact JSON text of a value; Dates and other objects are written as strings, DBNull as null.</summary>
        Friend Shared Function Export(ByVal value As Object) As String
            ' Export is Friend in this stub, so only this assembly can call it, while Jayrock's
            ' JsonConvert.Export is public.
            Dim sb As New Text.StringBuilder
            Write(sb, value)
            Return sb.ToString()
        End Function

        Private Shared Sub Write(ByVal sb As Text.StringBuilder, ByVal value As Object)
            If value Is Nothing OrElse TypeOf value Is DBNull Then
                sb.Append("null")
            ElseIf TypeOf value Is String Then
                sb.Append(NJ.JsonConvert.ToString(CStr(value)))
            ElseIf TypeOf value Is Boolean Then
                sb.Append(If(CBool(value), "true", "false"))
            ElseIf TypeOf value Is Date Then
                sb.Append(NJ.JsonConvert.ToString(CDate(value)))
            ElseIf TypeOf value Is Double OrElse TypeOf value Is Single Then
                sb.Append(CDbl(value).ToString("R", CultureInfo.InvariantCulture))
            ElseIf TypeOf value Is IDictionary Then
                Dim first As Boolean = True
                sb.Append("{")
                For Each e As DictionaryEntry In CType(value, IDictionary)
                    If Not first Then sb.Append(",")
                    first = False
                    sb.Append(NJ.JsonConvert.ToString(Convert.ToString(e.Key, CultureInfo.InvariantCulture))).Append(":")
                    Write(sb, e.Value)
                Next
                sb.Append("}")
            ElseIf TypeOf value Is ICollection Then
                Dim first As Boolean = True
                sb.Append("[")
                For Each v As Object In CType(value, ICollection)
                    If Not first Then sb.Append(",")
                    first = False
                    Write(sb, v)
                Next
                sb.Append("]")
            ElseIf TypeOf value Is IConvertible AndAlso Type.GetTypeCode(value.GetType()) >= TypeCode.SByte AndAlso Type.GetTypeCode(value.GetType()) <= TypeCode.Decimal Then
                sb.Append(Convert.ToString(value, CultureInfo.InvariantCulture))
            Else
                sb.Append(NJ.JsonConvert.ToString(Convert.ToString(value, CultureInfo.InvariantCulture)))
            End If
        End Sub
    End Class
End Namespace
