Namespace TORTERIOTools
    Public NotInheritable Class TORTERIOString
        ''' <summary>
        ''' Part Index (from 0) of Str split by Sep; a negative index counts from the end, -1 is the
        ''' last part. Out of range, or Str Nothing, gives "".
        ''' </summary>
        Public Shared Function TORTERIO_StringPart(Str As String, Index As Integer, Sep As String) As String
            If Str Is Nothing Then Return ""
            Dim parts() As String = Str.Split(New String() {Sep}, StringSplitOptions.None)
            If Index < 0 Then Index += parts.Length
            If Index < 0 OrElse Index >= parts.Length Then Return ""
            Return parts(Index)
        End Function

        Public NotInheritable Class TORTERIOSyntax
            ''' <summary>
            ''' Does Value fit Syntax, a Like pattern (* ? # [..])? An empty syntax takes every value.
            ''' An empty value passes only when EmptyAllowed. ErrStr tells why not; Name, when given,
            ''' names the value in it.
            ''' </summary>
            Public Shared Function compareString(Value As String, Syntax As String, IgnoreCase As Boolean, EmptyAllowed As Boolean, Language As Integer, ByRef ErrStr As String, Name As String) As Boolean
                ErrStr = ""
                Dim what As String = If(String.IsNullOrEmpty(Name), "Wert", "Wert von '" & Name & "'")
                Try
                    If Value Is Nothing OrElse Value.Length = 0 Then
                        If EmptyAllowed Then Return True
                        ErrStr = what & " ist leer, leere Werte sind nicht zulässig"
                        Return False
                    End If
                    If String.IsNullOrEmpty(Syntax) Then Return True
                    Dim res As Boolean
                    If IgnoreCase Then
                        res = Value.ToUpper Like Syntax.ToUpper
                    Else
                        res = Value Like Syntax
                    End If
                    If Not res Then ErrStr = what & " '" & Value & "' entspricht nicht der Syntax '" & Syntax & "'"
                    Return res
                Catch ex As Exception
                    ErrStr = "Unbekannter Fehler bei Syntaxprüfung '" & Syntax & "': " & ex.Message
                    Return False
                End Try
            End Function
        End Class
    End Class
End Namespace
