' SQL Server dialect -> PostgreSQL, for the SQL Server stand-in. Only what the program's and the
' libraries' statements need is translated; everything else goes to PostgreSQL as written.
' - A batch is split into statements at top-level semicolons.
' - Date strings: sessions run with DateStyle ISO, MDY, so PostgreSQL itself reads month/day/year
'   text with or without a 12-hour AM/PM time. A time-only string ('12:00:00 AM') given to a
'   datetime column gets SQL Server's 1900-01-01 date, and a bare number expression given to one
'   (01/01/1801 = 0) becomes that many days after 1900-01-01, as SQL Server converts int to
'   datetime. "Given to a datetime column" = in the VALUES of an INSERT with a column list, or
'   right after a comparison or "=" that follows the column's name.
' - CREATE TABLE: varchar/nvarchar/char/nchar(n|max) keep their width under a case-insensitive
'   collation (SQL Server's default collation ignores case); datetime becomes timestamp(3) held to
'   SQL Server's datetime range; bit becomes smallint, so 0/1 go in as written and the stand-in
'   returns such columns as bit; IDENTITY(seed, step) becomes an identity column; CLUSTERED and
'   NONCLUSTERED are dropped. Each column's declared name and type is kept as its comment, from
'   which the stand-in takes the column names and the bit type of result columns.
' - Unquoted names: PostgreSQL folds them to lower case, so any spelling finds the table or
'   column. Quoted numbers against int columns and 0/1 into bit (smallint) columns need nothing.
Imports System.Text.RegularExpressions

Friend Class Statement
    Public Text As String
    ''' <summary>Added by the translation (collation, comments): runs silently.</summary>
    Public Internal As Boolean
End Class

Friend Module Dialect

    Private Enum Kind
        Space
        Word
        Number
        Str
        Raw
        Punct
    End Enum

    Private Class Token
        Public Kind As Kind
        Public Text As String
        Public Sub New(ByVal k As Kind, ByVal t As String)
            Kind = k
            Text = t
        End Sub
        Public Function Is_(ByVal word As String) As Boolean
            Return String.Equals(Text, word, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Private ReadOnly TokenPattern As New Regex(
        "\G(?:(?<s>\s+|--[^\n]*|/\*.*?\*/)|(?<str>'(?:[^']|'')*')|(?<raw>(?<q>\$\w*\$).*?\k<q>|""[^""]*"")" &
        "|(?<num>\d+(?:\.\d+)?)|(?<w>[\p{L}_@#][\p{L}\p{N}_@#$]*)|(?<p>[<>!=]=|<>|.))", RegexOptions.Singleline)
    Private ReadOnly TimeOnly As New Regex("^\s*\d{1,2}:\d{2}(:\d{2}(\.\d{1,3})?)?\s*([AaPp][Mm])?\s*$")
    Private ReadOnly Comparisons As String() = {"=", "<", ">", "<=", ">=", "<>", "!="}

    Private Function Tokenize(ByVal sql As String) As List(Of Token)
        Dim list As New List(Of Token)
        Dim m = TokenPattern.Match(sql)
        While m.Success AndAlso m.Length > 0
            Dim k As Kind = If(m.Groups("s").Success, Kind.Space, If(m.Groups("str").Success, Kind.Str,
                            If(m.Groups("raw").Success, Kind.Raw, If(m.Groups("num").Success, Kind.Number,
                            If(m.Groups("w").Success, Kind.Word, Kind.Punct)))))
            list.Add(New Token(k, m.Value))
            m = m.NextMatch()
        End While
        Return list
    End Function

    ''' <summary>The spelling of each word in the text, by its lower-case form (first one wins).</summary>
    Public Function Spellings(ByVal sql As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each t In Tokenize(sql)
            If t.Kind = Kind.Word AndAlso Not d.ContainsKey(t.Text.ToLowerInvariant()) Then d(t.Text.ToLowerInvariant()) = t.Text
        Next
        Return d
    End Function

    ''' <summary>Translates one SQL Server batch into PostgreSQL statements.</summary>
    ''' <param name="dateTimeColumns">Lower-case names of the database's datetime columns.</param>
    Public Function Translate(ByVal sql As String, ByVal dateTimeColumns As HashSet(Of String)) As List(Of Statement)
        Dim result As New List(Of Statement)
        Dim current As New List(Of Token)
        Dim depth As Integer = 0
        For Each t In Tokenize(sql).Concat({New Token(Kind.Punct, ";")})
            If t.Kind = Kind.Punct AndAlso t.Text = "(" Then depth += 1
            If t.Kind = Kind.Punct AndAlso t.Text = ")" Then depth -= 1
            If t.Kind = Kind.Punct AndAlso t.Text = ";" AndAlso depth <= 0 Then
                If current.Any(Function(x) x.Kind <> Kind.Space) Then TranslateStatement(current, dateTimeColumns, result)
                current = New List(Of Token)
            Else
                current.Add(t)
            End If
        Next
        Return result
    End Function

    Private Sub TranslateStatement(ByVal toks As List(Of Token), ByVal dateTimeColumns As HashSet(Of String), ByVal result As List(Of Statement))
        Dim sig = toks.Where(Function(t) t.Kind <> Kind.Space).ToList()
        If sig.Count > 2 AndAlso sig(0).Is_("CREATE") AndAlso sig(1).Is_("TABLE") Then
            CreateTable(sig, result)
            Return
        End If
        ' Values given to datetime columns in INSERT ... (columns) VALUES (...)
        If sig(0).Is_("INSERT") Then
            Dim open = sig.FindIndex(Function(t) t.Text = "(")
            Dim values = sig.FindIndex(Function(t) t.Is_("VALUES"))
            If open > 0 AndAlso values > open Then
                Dim cols = sig.Skip(open).Take(values - open).Where(Function(t) t.Kind = Kind.Word).Select(Function(t) t.Text.ToLowerInvariant()).ToList()
                Dim i = values + 1
                While i < sig.Count AndAlso sig(i).Text = "("
                    Dim parts = SplitList(sig, i, i)
                    For c = 0 To Math.Min(cols.Count, parts.Count) - 1
                        If dateTimeColumns.Contains(cols(c)) Then ToDateTime(parts(c))
                    Next
                    i += 1
                    If i < sig.Count AndAlso sig(i).Text = "," Then i += 1
                End While
            End If
        End If
        ' Strings after "datetimecolumn =" (or another comparison)
        For i = 2 To sig.Count - 1
            If sig(i).Kind = Kind.Str AndAlso Comparisons.Contains(sig(i - 1).Text) AndAlso sig(i - 2).Kind = Kind.Word AndAlso
               dateTimeColumns.Contains(sig(i - 2).Text.ToLowerInvariant()) Then
                ToDateTime(New List(Of Token) From {sig(i)})
            End If
        Next
        result.Add(New Statement With {.Text = String.Concat(toks.Select(Function(t) t.Text)).Trim()})
    End Sub

    ''' <summary>The items of the parenthesised list that opens at sig(open), split at its top-level
    ''' commas; close is set to the index of its closing parenthesis.</summary>
    Private Function SplitList(ByVal sig As List(Of Token), ByVal open As Integer, ByRef close As Integer) As List(Of List(Of Token))
        Dim parts As New List(Of List(Of Token)) From {New List(Of Token)}
        Dim depth = 0
        close = sig.Count
        For i = open + 1 To sig.Count - 1
            Dim t = sig(i)
            If t.Text = "(" Then depth += 1
            If t.Text = ")" Then
                close = i
                If depth = 0 Then Exit For
                depth -= 1
            End If
            If t.Text = "," AndAlso depth = 0 Then
                parts.Add(New List(Of Token))
            Else
                parts.Last().Add(t)
            End If
        Next
        Return parts
    End Function

    ''' <summary>Makes one value that SQL Server would convert to datetime readable by PostgreSQL.</summary>
    Private Sub ToDateTime(ByVal value As List(Of Token))
        If value.Count = 0 Then Return
        If value.Count = 1 AndAlso value(0).Kind = Kind.Str Then
            Dim inner = value(0).Text.Substring(1, value(0).Text.Length - 2)
            If TimeOnly.IsMatch(inner) Then value(0).Text = "'1900-01-01 " & inner.Trim() & "'"
        ElseIf value.All(Function(v) v.Kind = Kind.Number OrElse "+-*/()".Contains(v.Text)) Then
            value(0).Text = "(TIMESTAMP '1900-01-01' + (" & value(0).Text
            value.Last().Text &= ") * INTERVAL '1 day')"
        End If
    End Sub

    Private Sub CreateTable(ByVal sig As List(Of Token), ByVal result As List(Of Statement))
        Dim open = sig.FindIndex(Function(t) t.Text = "(")
        Dim table = String.Concat(sig.Skip(2).Take(open - 2).Select(Function(t) t.Text))
        Dim defs As New List(Of String)
        Dim comments As New List(Of Statement)
        For Each part In SplitList(sig, open, 0)
            Dim words = part.Where(Function(t) Not t.Is_("CLUSTERED") AndAlso Not t.Is_("NONCLUSTERED")).ToList()
            Dim first = words(0)
            If {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK"}.Any(Function(k) first.Is_(k)) Then
                defs.Add(String.Join(" ", words.Select(Function(t) t.Text)))
                Continue For
            End If
            Dim sqlType = words(1).Text.ToLowerInvariant()
            Dim rest = 2
            Dim size = ""
            If words.Count > 3 AndAlso words(2).Text = "(" Then
                rest = words.FindIndex(Function(t) t.Text = ")") + 1
                size = String.Concat(words.Skip(3).Take(rest - 4).Select(Function(t) t.Text))
            End If
            Dim pgType As String
            Select Case sqlType
                Case "varchar", "nvarchar", "char", "nchar"
                    pgType = If(size.ToLowerInvariant() = "max", "text", If(sqlType.EndsWith("varchar"), "varchar", "char") & "(" & size & ")") & " COLLATE ci"
                Case "datetime"
                    pgType = "timestamp(3) CHECK (" & first.Text & " BETWEEN '1753-01-01' AND '9999-12-31 23:59:59.997')"
                Case "bit"
                    pgType = "smallint"
                Case Else
                    pgType = String.Join("", words.Skip(1).Take(rest - 1).Select(Function(t) t.Text))
            End Select
            Dim tail As New List(Of String)
            Dim i = rest
            While i < words.Count
                If words(i).Is_("IDENTITY") Then
                    Dim seed = "1", stepBy = "1"
                    If i + 5 < words.Count AndAlso words(i + 1).Text = "(" Then
                        seed = words(i + 2).Text
                        stepBy = words(i + 4).Text
                        i += 5
                    End If
                    tail.Add("GENERATED ALWAYS AS IDENTITY (START WITH " & seed & " INCREMENT BY " & stepBy & ")")
                Else
                    tail.Add(words(i).Text)
                End If
                i += 1
            End While
            defs.Add(first.Text & " " & pgType & " " & String.Join(" ", tail))
            comments.Add(New Statement With {.Internal = True, .Text = "COMMENT ON COLUMN " & table & "." & first.Text & " IS '" & first.Text & " " & sqlType & "'"})
        Next
        result.Add(New Statement With {.Internal = True, .Text = "CREATE COLLATION IF NOT EXISTS ci (provider = icu, locale = 'und-u-ks-level2', deterministic = false)"})
        result.Add(New Statement With {.Text = "CREATE TABLE " & table & " (" & String.Join(", ", defs) & ")"})
        result.AddRange(comments)
    End Sub

End Module
