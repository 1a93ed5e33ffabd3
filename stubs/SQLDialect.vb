' Part of the stand-in host server: rewrites the forms of the module's T-SQL that SQLite does not
' run into SQLite's own, and nothing else. String literals are left alone by every rewrite.
Imports System.Text.RegularExpressions

Namespace Mellaria.SAF.SAFHost

    Public Module SQLDialect

        Private Const LIT As String = "\u0001(\d+)\u0001"

        Public Function ToSQLite(SQL As String) As String
            ' Literals are set aside behind markers while the statement is rewritten.
            Dim mLiterals As New List(Of String)
            Dim s = Regex.Replace(SQL, "'(?:[^']|'')*'", Function(m)
                                                             mLiterals.Add(m.Value)
                                                             Return ChrW(1) & (mLiterals.Count - 1) & ChrW(1)
                                                         End Function)
            Const O As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            s = Regex.Replace(s, "(?<![\w])N(?=\u0001)", "", O)
            s = Regex.Replace(s, "^\s*IF\s+OBJECT_ID\s*\(\s*" & LIT & "\s*,\s*" & LIT & "\s*\)\s+IS\s+NOT\s+NULL\s+DROP\s+TABLE\s+(\w+)", "DROP TABLE IF EXISTS $3", O)
            s = Regex.Replace(s, "\s+with\s*\(\s*nolock\s*\)\s*", " ", O)
            s = Regex.Replace(s, "\bIsNull\s*\(", "ifnull(", O)
            s = Regex.Replace(s, "^\s*SELECT\s+(.*?)\s+INTO\s+(\w+)\s+FROM\s", "CREATE TABLE $2 AS SELECT $1 FROM ", O)
            s = Regex.Replace(s, "^\s*UPDATE\s+(\w+)\s+SET\s+(.*?)\s+FROM\s+(\w+)\s+\1\s+INNER\s+JOIN\s+(\w+\s+\w+)\s+ON\s+(.*?)\s+WHERE\s+(.*)$", "UPDATE $3 AS $1 SET $2 FROM $4 WHERE $5 AND ($6)", O)
            s = Regex.Replace(s, "^\s*UPDATE\s+(\w+)\s+SET\s+(.*?)\s+FROM\s+(\w+)\s+\1\s*,\s*(\w+\s+\w+)\s+WHERE\s+(.*)$", "UPDATE $3 AS $1 SET $2 FROM $4 WHERE $5", O)
            s = Regex.Replace(s, "^\s*UPDATE\s+(\w+)\s+SET\s+(.*?)\s+FROM\s+(\w+)\s+\1\s+WHERE\s+(.*)$", "UPDATE $3 AS $1 SET $2 WHERE $4", O)
            s = RewriteTop(s)
            Return Regex.Replace(s, LIT, Function(m) mLiterals(CInt(m.Groups(1).Value)))
        End Function

        ' SELECT TOP n ... becomes SELECT ... LIMIT n, the LIMIT closing the SELECT's own bracket.
        Private Function RewriteTop(s As String) As String
            Dim mMatch = Regex.Match(s, "\bSELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
            While mMatch.Success
                Dim lDepth = 0, lEnd = s.Length
                For i = mMatch.Index + mMatch.Length To s.Length - 1
                    If s(i) = "("c Then lDepth += 1
                    If s(i) = ")"c Then lDepth -= 1
                    If lDepth < 0 Then lEnd = i : Exit For
                Next
                s = s.Substring(0, mMatch.Index) & "SELECT " & s.Substring(mMatch.Index + mMatch.Length, lEnd - mMatch.Index - mMatch.Length) & " LIMIT " & mMatch.Groups(1).Value & s.Substring(lEnd)
                mMatch = Regex.Match(s, "\bSELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
            End While
            Return s
        End Function

    End Module

End Namespace
