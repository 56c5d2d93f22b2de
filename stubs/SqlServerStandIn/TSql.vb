' Stand-in for SQL Server (not SQL Server): rewrites the T-SQL that the library writes into PostgreSQL's.
Module TSql
    ' Created in the database at start: what T-SQL has and PostgreSQL lacks.
    Public Const Funciones As String = "
CREATE DOMAIN datetime AS timestamp(3);
CREATE FUNCTION tsql_datetime(v text) RETURNS timestamp LANGUAGE sql
    AS $$ SELECT CASE WHEN btrim(v) = '' THEN timestamp '1900-01-01' ELSE v::timestamp END $$;
CREATE FUNCTION tsql_datetime(v timestamp) RETURNS timestamp LANGUAGE sql AS $$ SELECT v $$;
CREATE FUNCTION tsql_varchar10(v timestamp, estilo int) RETURNS text LANGUAGE sql
    AS $$ SELECT CASE estilo WHEN 103 THEN to_char(v, 'DD/MM/YYYY') END $$;
CREATE FUNCTION str(v numeric) RETURNS text LANGUAGE sql
    AS $$ SELECT CASE WHEN length(round(v)::text) > 10 THEN repeat('*', 10) ELSE lpad(round(v)::text, 10) END $$;
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
CREATE FUNCTION tsql_bit_igual(b boolean, n integer) RETURNS boolean LANGUAGE sql AS $$ SELECT b = (n <> 0) $$;
CREATE OPERATOR = (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tsql_bit_igual);"

    ' The schema script's spelling of its table and column names, which PostgreSQL folds to lower case; read at start.
    Public ReadOnly NombresEsquema As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub LeerNombres(esquema As String)
        For Each m As Match In Regex.Matches(esquema, "\w+")
            NombresEsquema.TryAdd(m.Value, m.Value)
        Next
    End Sub

    Private ReadOnly Cast As New Regex("\bCAST\s*\(", RegexOptions.IgnoreCase)

    Public Function APostgres(sql As String) As String
        ' DECLARE @v AS type and SET @v = value: @v becomes CAST(value AS type).
        Dim tipos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        sql = Regex.Replace(sql, "\bDECLARE\s+@(\w+)\s+(?:AS\s+)?(\w+(?:\s*\([\d\s,]*\))?)",
                            Function(m)
                                tipos(m.Groups(1).Value) = m.Groups(2).Value
                                Return ""
                            End Function, RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bSET\s+@(\w+)\s*=\s*(@\w+|'(?:[^']|'')*'|[-\w.]+)",
                            Function(m)
                                valores(m.Groups(1).Value) = m.Groups(2).Value
                                Return ""
                            End Function, RegexOptions.IgnoreCase)
        For Each v In tipos
            Dim valor = If(valores.ContainsKey(v.Key), valores(v.Key), "NULL")
            sql = Regex.Replace(sql, "@" & v.Key & "\b", "CAST(" & valor & " AS " & v.Value & ")", RegexOptions.IgnoreCase)
        Next
        sql = Regex.Replace(sql, "\bWITH\s*\(\s*NOLOCK\s*\)", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bISNULL\s*\(", "COALESCE(", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bCONVERT\s*\(\s*VARCHAR\s*\(\s*10\s*\)\s*,", "tsql_varchar10(", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bBIT\b", "BOOLEAN", RegexOptions.IgnoreCase)
        Return Casts(sql)
    End Function

    ' CAST(x AS DATETIME) and CAST(x AS DATE) read a date string day first, and '' as 1 January 1900.
    Private Function Casts(sql As String) As String
        Dim m = Cast.Match(sql)
        Do While m.Success
            Dim inicio = m.Index + m.Length, nivel = 1, i = inicio
            Do While nivel > 0
                Select Case sql(i)
                    Case "("c : nivel += 1
                    Case ")"c : nivel -= 1
                    Case "'"c : i = sql.IndexOf("'"c, i + 1)
                End Select
                i += 1
            Loop
            Dim partes = Regex.Match(sql.Substring(inicio, i - 1 - inicio), "^(.*)\sAS\s+(\w+)(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim expr = Casts(partes.Groups(1).Value), tipo = partes.Groups(2).Value
            Dim nuevo As String
            Select Case tipo.ToUpperInvariant()
                Case "DATETIME" : nuevo = "tsql_datetime(" & expr & ")"
                Case "DATE" : nuevo = "CAST(tsql_datetime(" & expr & ") AS date)"
                Case Else : nuevo = "CAST(" & expr & " AS " & tipo & partes.Groups(3).Value & ")"
            End Select
            sql = sql.Substring(0, m.Index) & nuevo & sql.Substring(i)
            m = Cast.Match(sql, m.Index + nuevo.Length)
        Loop
        Return sql
    End Function

    ' A column's name as SQL Server gives it: the alias as the statement writes it, else the schema's spelling.
    Public Function Nombres(sql As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each m As Match In Regex.Matches(sql, "\bAS\s+(\w+)", RegexOptions.IgnoreCase)
            d.TryAdd(m.Groups(1).Value, m.Groups(1).Value)
        Next
        For Each nombre In NombresEsquema
            d.TryAdd(nombre.Key, nombre.Value)
        Next
        Return d
    End Function
End Module
