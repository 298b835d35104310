Imports System.Text

Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>Builds the text of a WHERE clause from the conditions that its caller adds (their values come as SQL text).</summary>
    Public Class Criteria
        Private ReadOnly sbWhere As New StringBuilder

        Public Sub Add(ByVal Field As String, ByVal [Operator] As String, ByVal Value As String, Optional ByVal Conjunction As String = "")
            If sbWhere.Length > 0 Then sbWhere.Append(" " & If(Conjunction = "", "AND", Conjunction) & " ")
            If [Operator].ToUpper = "IN" Then Value = "(" & Value & ")"
            sbWhere.Append(Field & " " & [Operator] & " " & Value)
        End Sub

        Public Overrides Function ToString() As String
            Return sbWhere.ToString
        End Function
    End Class

End Namespace
