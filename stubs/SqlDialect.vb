' Stand-in for onco.data.clsDataAccess, its dialect layer (no vendor counterpart of its own) for the SQLite database
' stand-in. It turns the SQL Server and Pervasive forms that the program's own statements use into SQLite, runs
' T-SQL batches (IF [NOT] EXISTS ... BEGIN ... END ELSE ..., DECLARE/SET @x, several statements in one text) one
' statement at a time, and registers the T-SQL/Pervasive functions as SQLite functions.
Option Strict Off
Option Explicit On

Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace onco.data

    ''' <summary>
    ''' Batches are tokenized, split by BatchParser into statement, IF, block and SET nodes, and
    ''' each statement's tokens then pass through Translate's rewrites in a fixed order: catalog
    ''' views, VALUES aliases, TOP, function calls, "+" to "||", and date literals. The rewritten
    ''' text is then rendered. The registered SQLite functions do at run time the conversions that
    ''' the text rewrite hands to them. Many T-SQL forms that SQL Server accepts throw
    ''' SqlNotSupportedException here instead, as noted where they are rejected.
    ''' </summary>
    Friend Enum SqlTokenKind
        Word
        Number
        Str
        QIdent
        Var
        Punct
    End Enum

    Friend Class SqlToken
        Public ReadOnly Kind As SqlTokenKind
        Public ReadOnly Text As String
        Public ReadOnly Space As Boolean
        Public Sub New(pKind As SqlTokenKind, pText As String, Optional pSpace As Boolean = True)
            Kind = pKind : Text = pText : Space = pSpace
        End Sub
        Public ReadOnly Property Upper As String
            Get
                Return Text.ToUpperInvariant
            End Get
        End Property
        Public Function IsWord(ParamArray pNames() As String) As Boolean
            If Kind <> SqlTokenKind.Word Then Return False
            For Each s As String In pNames
                If String.Equals(Text, s, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function
        Public Function IsPunct(pText As String) As Boolean
            Return Kind = SqlTokenKind.Punct AndAlso Text = pText
        End Function
        ''' <summary>Identifier text without [brackets] or "quotes".</summary>
        Public ReadOnly Property Name As String
            Get
                If Kind = SqlTokenKind.QIdent Then Return Text.Substring(1, Text.Length - 2)
                Return Text
            End Get
        End Property
    End Class

    Friend Class SqlNotSupportedException
        Inherits Exception
        Public Sub New(pWhat As String, pSQL As String)
            MyBase.New("not supported by the SQLite stand-in: " & pWhat & vbCrLf & "SQL: " & pSQL)
        End Sub
    End Class

#Region "Batch tree"
    Friend MustInherit Class SqlNode
    End Class
    Friend Class SqlStatementNode
        Inherits SqlNode
        Public Tokens As List(Of SqlToken)
    End Class
    Friend Class SqlIfNode
        Inherits SqlNode
        Public Condition As List(Of SqlToken)
        Public ThenPart As SqlNode
        Public ElsePart As SqlNode
    End Class
    Friend Class SqlBlockNode
        Inherits SqlNode
        Public ReadOnly Items As New List(Of SqlNode)
    End Class
    Friend Class SqlSetNode
        Inherits SqlNode
        Public VarName As String
        Public Expression As List(Of SqlToken)
    End Class
#End Region

    Friend Module SqlDialect
        Private ReadOnly StatementWords As New HashSet(Of String)({"SELECT", "INSERT", "UPDATE", "DELETE", "IF", "BEGIN", "END", "ELSE",
            "DECLARE", "SET"}, StringComparer.OrdinalIgnoreCase)
        ' The types the program's T-SQL CONVERT(type, ...) calls name.
        Private ReadOnly TypeWords As New HashSet(Of String)({"VARCHAR", "VARBINARY", "DATETIME"}, StringComparer.OrdinalIgnoreCase)
        ' The CAST types the program uses whose CAST SQLite would get silently wrong (affinity): they go to TSQL_CONVERT.
        Private ReadOnly CastToConvert As New HashSet(Of String)({"DATETIME", "DATE", "FLOAT"}, StringComparer.OrdinalIgnoreCase)
        ' Words after which "IF(" is the Pervasive function and not a T-SQL statement.
        Private ReadOnly ExpressionWords As New HashSet(Of String)({"SELECT", "DISTINCT", "THEN", "ELSE", "WHEN", "AND", "OR", "NOT", "ON",
            "WHERE", "BY", "IN", "IS", "LIKE", "HAVING", "SET", "VALUES", "RETURN"}, StringComparer.OrdinalIgnoreCase)
        ' Words that follow a table reference and so are not its alias.
        Private ReadOnly NotAliasWords As New HashSet(Of String)({"WHERE", "JOIN", "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "OUTER", "ON",
            "GROUP", "ORDER", "UNION", "HAVING", "LIMIT", "EXCEPT", "INTERSECT", "SET", "VALUES", "USING", "NATURAL"}, StringComparer.OrdinalIgnoreCase)

        Friend Const DATEFORMAT As String = "yyyy-MM-dd HH:mm:ss"

#Region "Tokens"
        Friend Function Tokenize(pSQL As String) As List(Of SqlToken)
            Dim lst As New List(Of SqlToken)
            Dim n As Integer = pSQL.Length
            Dim i As Integer = 0
            Dim blnSpace As Boolean = False
            While i < n
                Dim c As Char = pSQL(i)
                If Char.IsWhiteSpace(c) Then
                    blnSpace = True : i += 1 : Continue While
                End If
                If c = "-"c AndAlso i + 1 < n AndAlso pSQL(i + 1) = "-"c Then
                    Dim j As Integer = pSQL.IndexOf(ChrW(10), i)
                    i = If(j < 0, n, j + 1) : blnSpace = True : Continue While
                End If
                If c = "/"c AndAlso i + 1 < n AndAlso pSQL(i + 1) = "*"c Then
                    Dim j As Integer = pSQL.IndexOf("*/", i + 2, StringComparison.Ordinal)
                    i = If(j < 0, n, j + 2) : blnSpace = True : Continue While
                End If
                Dim intStart As Integer = i
                Dim eKind As SqlTokenKind
                If c = "'"c Then
                    i += 1
                    Dim blnClosed As Boolean = False
                    While i < n
                        If pSQL(i) = "'"c Then
                            If i + 1 < n AndAlso pSQL(i + 1) = "'"c Then
                                i += 2 : Continue While
                            End If
                            i += 1 : blnClosed = True : Exit While
                        End If
                        i += 1
                    End While
                    If Not blnClosed Then Throw New SqlNotSupportedException("an unterminated string literal", pSQL)
                    eKind = SqlTokenKind.Str
                ElseIf c = "["c OrElse c = """"c Then
                    ' SQL Server reads "]]" inside a bracketed name as one "]"; here the name ends
                    ' at the first "]".
                    Dim j As Integer = pSQL.IndexOf(If(c = "["c, "]"c, """"c), i + 1)
                    If j < 0 Then Throw New SqlNotSupportedException("an unterminated quoted name", pSQL)
                    i = j + 1 : eKind = SqlTokenKind.QIdent
                ElseIf c = "@"c Then
                    i += 1
                    While i < n AndAlso (Char.IsLetterOrDigit(pSQL(i)) OrElse pSQL(i) = "_"c)
                        i += 1
                    End While
                    eKind = SqlTokenKind.Var
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(pSQL(i + 1))) Then
                    While i < n AndAlso (Char.IsDigit(pSQL(i)) OrElse pSQL(i) = "."c)
                        i += 1
                    End While
                    eKind = SqlTokenKind.Number
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    While i < n AndAlso (Char.IsLetterOrDigit(pSQL(i)) OrElse pSQL(i) = "_"c)
                        i += 1
                    End While
                    eKind = SqlTokenKind.Word
                Else
                    Dim strTwo As String = If(i + 1 < n, pSQL.Substring(i, 2), "")
                    If Array.IndexOf({"<=", ">=", "<>", "||"}, strTwo) >= 0 Then i += 2 Else i += 1
                    eKind = SqlTokenKind.Punct
                End If
                lst.Add(New SqlToken(eKind, pSQL.Substring(intStart, i - intStart), blnSpace))
                blnSpace = False
            End While
            Return lst
        End Function

        Friend Function Render(pTokens As IEnumerable(Of SqlToken)) As String
            Dim sb As New StringBuilder
            Dim oPrev As SqlToken = Nothing
            For Each t As SqlToken In pTokens
                If oPrev IsNot Nothing AndAlso (t.Space OrElse (oPrev.Kind <> SqlTokenKind.Punct AndAlso t.Kind <> SqlTokenKind.Punct)) Then sb.Append(" "c)
                sb.Append(t.Text)
                oPrev = t
            Next
            Return sb.ToString
        End Function

        Private Function W(pText As String) As SqlToken
            Return New SqlToken(SqlTokenKind.Word, pText)
        End Function
        Private Function P(pText As String, Optional pSpace As Boolean = False) As SqlToken
            Return New SqlToken(SqlTokenKind.Punct, pText, pSpace)
        End Function
        Friend Function Quote(pText As String) As String
            Return "'" & pText.Replace("'", "''") & "'"
        End Function
        Private Function Unquote(pText As String) As String
            Return pText.Substring(1, pText.Length - 2).Replace("''", "'")
        End Function
        Private Function S(pText As String) As SqlToken
            Return New SqlToken(SqlTokenKind.Str, Quote(pText))
        End Function

        '''<summary>The index of the parenthesis that matches the one at pAt (searching forward from "(", backward from ")").</summary>
        Private Function FindMatch(pList As List(Of SqlToken), pAt As Integer) As Integer
            Dim intStep As Integer = If(pList(pAt).IsPunct("("), 1, -1)
            Dim intDepth As Integer = 0
            Dim i As Integer = pAt
            While i >= 0 AndAlso i < pList.Count
                If pList(i).IsPunct("(") Then intDepth += intStep
                If pList(i).IsPunct(")") Then intDepth -= intStep
                If intDepth = 0 Then Return i
                i += intStep
            End While
            Throw New SqlNotSupportedException("unbalanced parentheses", Render(pList))
        End Function

        ''' <summary>The arguments between pFrom and pTo (inclusive), split at the commas of that level.</summary>
        Private Function SplitArgs(pList As List(Of SqlToken), pFrom As Integer, pTo As Integer) As List(Of List(Of SqlToken))
            Dim lst As New List(Of List(Of SqlToken))
            Dim cur As New List(Of SqlToken)
            Dim intDepth As Integer = 0
            For i As Integer = pFrom To pTo
                Dim t As SqlToken = pList(i)
                If t.IsPunct("(") Then intDepth += 1
                If t.IsPunct(")") Then intDepth -= 1
                If intDepth = 0 AndAlso t.IsPunct(",") Then
                    lst.Add(cur) : cur = New List(Of SqlToken)
                Else
                    cur.Add(t)
                End If
            Next
            If cur.Count > 0 OrElse lst.Count > 0 Then lst.Add(cur)
            Return lst
        End Function
#End Region

#Region "Batch parser"
        Friend Function ParseBatch(pSQL As String) As List(Of SqlNode)
            Return New BatchParser(Tokenize(pSQL), pSQL).ParseAll()
        End Function

        Private Class BatchParser
            Private ReadOnly m_lst As List(Of SqlToken)
            Private ReadOnly m_strSQL As String
            Private m_intPos As Integer

            Public Sub New(pTokens As List(Of SqlToken), pSQL As String)
                m_lst = pTokens : m_strSQL = pSQL
            End Sub

            Private Function Unsupported(pWhat As String) As Exception
                Return New SqlNotSupportedException(pWhat, m_strSQL)
            End Function

            Private Sub SkipSemicolons()
                While m_intPos < m_lst.Count AndAlso m_lst(m_intPos).IsPunct(";")
                    m_intPos += 1
                End While
            End Sub

            Private Function At(pWord As String) As Boolean
                Return m_intPos < m_lst.Count AndAlso m_lst(m_intPos).IsWord(pWord)
            End Function

            Public Function ParseAll() As List(Of SqlNode)
                Dim lst As New List(Of SqlNode)
                SkipSemicolons()
                While m_intPos < m_lst.Count
                    lst.Add(ParseStatement())
                    SkipSemicolons()
                End While
                Return lst
            End Function

            Private Function ParseStatement() As SqlNode
                Dim t As SqlToken = m_lst(m_intPos)
                If t.Kind = SqlTokenKind.Word Then
                    Select Case t.Upper
                        Case "BEGIN"
                            m_intPos += 1
                            Dim oBlock As New SqlBlockNode
                            Do
                                SkipSemicolons()
                                If m_intPos >= m_lst.Count Then Throw Unsupported("BEGIN without END")
                                If At("END") Then
                                    m_intPos += 1 : Exit Do
                                End If
                                oBlock.Items.Add(ParseStatement())
                            Loop
                            Return oBlock
                        Case "IF"
                            m_intPos += 1
                            Dim oIf As New SqlIfNode With {.Condition = Collect(True)}
                            If oIf.Condition.Count = 0 Then Throw Unsupported("IF without a condition")
                            SkipSemicolons()
                            If m_intPos >= m_lst.Count Then Throw Unsupported("IF without a statement")
                            oIf.ThenPart = ParseStatement()
                            Dim intSave As Integer = m_intPos
                            SkipSemicolons()
                            If At("ELSE") Then
                                m_intPos += 1
                                SkipSemicolons()
                                If m_intPos >= m_lst.Count Then Throw Unsupported("ELSE without a statement")
                                oIf.ElsePart = ParseStatement()
                            Else
                                m_intPos = intSave
                            End If
                            Return oIf
                        Case "DECLARE"
                            ' DECLARE @x type (the one form the program sends): @x starts as NULL.
                            m_intPos += 1
                            Dim lstDecl As List(Of SqlToken) = Collect(False)
                            ' Only "DECLARE @x type" with a one-word type passes. SQL Server also
                            ' accepts an initial value, several variables in one DECLARE, and a
                            ' type with a length such as VARCHAR(10); all of these throw here.
                            If lstDecl.Count <> 2 OrElse lstDecl(0).Kind <> SqlTokenKind.Var Then Throw Unsupported("this DECLARE form")
                            Return New SqlSetNode With {.VarName = lstDecl(0).Text, .Expression = New List(Of SqlToken) From {W("NULL")}}
                        Case "SET"
                            m_intPos += 1
                            Dim lstSet As List(Of SqlToken) = Collect(False)
                            If lstSet.Count < 3 OrElse lstSet(0).Kind <> SqlTokenKind.Var OrElse Not lstSet(1).IsPunct("=") Then Throw Unsupported("this SET form")
                            Return New SqlSetNode With {.VarName = lstSet(0).Text, .Expression = lstSet.GetRange(2, lstSet.Count - 2)}
                        Case "ELSE", "END"
                            Throw Unsupported(t.Upper & " without IF/BEGIN")
                    End Select
                End If
                Return New SqlStatementNode With {.Tokens = Collect(False)}
            End Function

            ''' <summary>Tokens up to the start of the next statement (T-SQL needs no ";" between statements).</summary>
            Private Function Collect(pCondition As Boolean) As List(Of SqlToken)
                Dim lst As New List(Of SqlToken)
                Dim intDepth As Integer = 0
                Dim intCase As Integer = 0
                Dim blnSet As Boolean = False
                While m_intPos < m_lst.Count
                    Dim t As SqlToken = m_lst(m_intPos)
                    If t.Kind = SqlTokenKind.Punct Then
                        If t.Text = "(" Then intDepth += 1
                        If t.Text = ")" Then
                            intDepth -= 1
                            If intDepth < 0 Then Throw Unsupported("unbalanced parentheses")
                        End If
                        If t.Text = ";" AndAlso intDepth = 0 Then Exit While
                    ElseIf t.Kind = SqlTokenKind.Word Then
                        Dim u As String = t.Upper
                        If u = "CASE" Then
                            intCase += 1
                        ElseIf u = "END" AndAlso intCase > 0 Then
                            intCase -= 1
                        ElseIf intDepth = 0 AndAlso intCase = 0 AndAlso lst.Count > 0 AndAlso StatementWords.Contains(u) AndAlso IsBoundary(lst, u, pCondition, blnSet) Then
                            Exit While
                        End If
                        If intDepth = 0 AndAlso u = "SET" Then blnSet = True
                    End If
                    lst.Add(t)
                    m_intPos += 1
                End While
                If intDepth > 0 Then Throw Unsupported("unbalanced parentheses")
                Return lst
            End Function

            Private Function IsBoundary(pStatement As List(Of SqlToken), pWord As String, pCondition As Boolean, pSet As Boolean) As Boolean
                If pCondition Then Return True
                Dim strFirst As String = pStatement(0).Upper
                Dim oPrev As SqlToken = pStatement(pStatement.Count - 1)
                Select Case pWord
                    Case "SELECT"
                        If oPrev.IsWord("UNION", "ALL", "EXCEPT", "INTERSECT", "AS") Then Return False
                    Case "SET"
                        If strFirst = "UPDATE" AndAlso Not pSet Then Return False
                    Case "IF"
                        ' The Pervasive IF(c, a, b) function inside an expression.
                        If m_intPos + 1 < m_lst.Count AndAlso m_lst(m_intPos + 1).IsPunct("(") Then
                            If oPrev.Kind = SqlTokenKind.Punct AndAlso oPrev.Text <> ")" Then Return False
                            If oPrev.Kind = SqlTokenKind.Word AndAlso ExpressionWords.Contains(oPrev.Text) Then Return False
                        End If
                End Select
                Return True
            End Function
        End Class
#End Region

#Region "Statement rewriting"
        ''' <summary>
        ''' Turns one statement (or an IF condition, or a SET expression) into SQLite. pVars holds the batch's @variables, which
        ''' stay in the text as SQLite parameters; pColumnType gives the kind of a column name in the database (TEXT, DATETIME, DATE, TIME or NUMBER; "" when
        ''' unknown), for "+" on strings and for date literals.
        ''' </summary>
        Friend Function Translate(pTokens As List(Of SqlToken), pVars As IDictionary(Of String, Object), pColumnType As Func(Of String, String), pOriginal As String) As String
            Dim lst As New List(Of SqlToken)(pTokens)
            Dim oUndeclared As SqlToken = lst.Find(Function(t) t.Kind = SqlTokenKind.Var AndAlso Not pVars.ContainsKey(t.Text))
            If oUndeclared IsNot Nothing Then Throw New SqlNotSupportedException("the variable " & oUndeclared.Text & " (not declared in the batch)", pOriginal)
            RewriteCatalog(lst)
            RewriteValuesAlias(lst)
            RewriteTop(lst, pOriginal)
            lst = RewriteFunctions(lst, pOriginal)
            RewriteConcatenation(lst, pColumnType)
            NormaliseDateLiterals(lst, pColumnType)
            Return Render(lst)
        End Function

#Region "Catalog"
        ' The catalog views the program reads, with the columns it reads, as subqueries over sqlite_master.
        Private ReadOnly Catalog As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"sys.objects", "SELECT m.name COLLATE NOCASE AS name, m.name COLLATE NOCASE AS object_id FROM sqlite_master m WHERE m.type IN ('table','view')"},
            {"sys.columns", "SELECT m.name COLLATE NOCASE AS object_id, c.name COLLATE NOCASE AS name FROM sqlite_master m, pragma_table_info(m.name) c WHERE m.type IN ('table','view')"},
            {"INFORMATION_SCHEMA.COLUMNS", "SELECT m.name COLLATE NOCASE AS TABLE_NAME, c.name COLLATE NOCASE AS COLUMN_NAME FROM sqlite_master m, pragma_table_info(m.name) c WHERE m.type IN ('table','view')"}}

        ''' <summary>sys.objects, sys.columns and INFORMATION_SCHEMA.COLUMNS become subqueries over sqlite_master.</summary>
        Private Sub RewriteCatalog(pList As List(Of SqlToken))
            ' The rewritten sys.objects has only name and object_id, and its object_id holds the
            ' table name as text. sys.columns and INFORMATION_SCHEMA.COLUMNS have only the columns
            ' listed in Catalog. In SQL Server, object_id is an integer and these views have many
            ' more columns, which a query here cannot read.
            Dim i As Integer = 0
            While i + 2 < pList.Count
                Dim t As SqlToken = pList(i)
                Dim strSub As String = Nothing
                If t.Kind <> SqlTokenKind.Word OrElse Not pList(i + 1).IsPunct(".") OrElse (i > 0 AndAlso pList(i - 1).IsPunct(".")) OrElse
                   Not Catalog.TryGetValue(t.Text & "." & pList(i + 2).Name, strSub) Then
                    i += 1 : Continue While
                End If
                Dim strAlias As String = pList(i + 2).Name
                Dim intNext As Integer = i + 3
                Dim lstNew As New List(Of SqlToken)
                If intNext < pList.Count AndAlso pList(intNext).IsPunct(".") Then
                    ' sys.objects.name: a column qualifier, which is the subquery's alias.
                    lstNew.Add(New SqlToken(SqlTokenKind.Word, strAlias, t.Space))
                Else
                    lstNew.Add(P("(", t.Space))
                    lstNew.AddRange(Tokenize(strSub))
                    lstNew.Add(P(")"))
                    Dim blnHasAlias As Boolean = intNext < pList.Count AndAlso (pList(intNext).IsWord("AS") OrElse
                        ((pList(intNext).Kind = SqlTokenKind.Word OrElse pList(intNext).Kind = SqlTokenKind.QIdent) AndAlso Not NotAliasWords.Contains(pList(intNext).Text)))
                    If Not blnHasAlias Then lstNew.AddRange({W("AS"), W(strAlias)})
                End If
                pList.RemoveRange(i, 3)
                pList.InsertRange(i, lstNew)
                i += lstNew.Count
            End While
        End Sub
#End Region

        ''' <summary>(VALUES (a),(b)) AS x(c) becomes (SELECT column1 AS c FROM (VALUES (a),(b))) AS x.</summary>
        Private Sub RewriteValuesAlias(pList As List(Of SqlToken))
            For i As Integer = pList.Count - 2 To 0 Step -1
                If pList(i).IsPunct("(") AndAlso pList(i + 1).IsWord("VALUES") Then
                    Dim intClose As Integer = FindMatch(pList, i)
                    Dim m As Integer = intClose + 1
                    If m < pList.Count AndAlso pList(m).IsWord("AS") Then m += 1
                    If m + 1 < pList.Count AndAlso (pList(m).Kind = SqlTokenKind.Word OrElse pList(m).Kind = SqlTokenKind.QIdent) AndAlso pList(m + 1).IsPunct("(") Then
                        Dim intColClose As Integer = FindMatch(pList, m + 1)
                        Dim lstNew As New List(Of SqlToken) From {P("(", pList(i).Space), W("SELECT")}
                        Dim intCol As Integer = 0
                        For Each lstCol As List(Of SqlToken) In SplitArgs(pList, m + 2, intColClose - 1)
                            intCol += 1
                            If intCol > 1 Then lstNew.Add(P(","))
                            lstNew.AddRange({W("column" & intCol), W("AS"), lstCol(0)})
                        Next
                        lstNew.AddRange({W("FROM"), P("(", True)})
                        lstNew.AddRange(pList.GetRange(i + 1, intClose - i))
                        lstNew.AddRange({P(")"), W("AS"), pList(m)})
                        pList.RemoveRange(i, intColClose - i + 1)
                        pList.InsertRange(i, lstNew)
                    End If
                End If
            Next
        End Sub

        ''' <summary>SELECT [DISTINCT] TOP n ... becomes SELECT [DISTINCT] ... LIMIT n, at the end of that SELECT's parentheses.</summary>
        Private Sub RewriteTop(pList As List(Of SqlToken), pOriginal As String)
            For i As Integer = 0 To pList.Count - 1
                If Not pList(i).IsWord("SELECT") Then Continue For
                Dim j As Integer = i + 1
                If j < pList.Count AndAlso pList(j).IsWord("DISTINCT", "ALL") Then j += 1
                If j >= pList.Count OrElse Not pList(j).IsWord("TOP") Then Continue For
                ' SQL Server also accepts TOP (expression), e.g. TOP (@n); here only a plain
                ' number after TOP passes, and PERCENT and WITH TIES throw just below.
                If j + 1 >= pList.Count OrElse pList(j + 1).Kind <> SqlTokenKind.Number Then Throw New SqlNotSupportedException("this TOP form", pOriginal)
                Dim oLimit As SqlToken = pList(j + 1)
                Dim k As Integer = j + 2
                If k < pList.Count AndAlso pList(k).IsWord("PERCENT", "WITH") Then Throw New SqlNotSupportedException("TOP ... PERCENT/WITH TIES", pOriginal)
                Dim intEnd As Integer = pList.Count
                Dim intDepth As Integer = 0
                For m As Integer = k To pList.Count - 1
                    If pList(m).IsPunct("(") Then intDepth += 1
                    If pList(m).IsPunct(")") Then
                        If intDepth = 0 Then
                            intEnd = m : Exit For
                        End If
                        intDepth -= 1
                    End If
                Next
                pList.InsertRange(intEnd, {W("LIMIT"), New SqlToken(oLimit.Kind, oLimit.Text)})
                pList.RemoveRange(j, 2)
            Next
        End Sub

        Private Function IsTypeSpec(pArg As List(Of SqlToken)) As Boolean
            If pArg.Count = 0 OrElse pArg(0).Kind <> SqlTokenKind.Word OrElse Not TypeWords.Contains(pArg(0).Text) Then Return False
            Return pArg.Count = 1 OrElse (pArg(1).IsPunct("(") AndAlso pArg(pArg.Count - 1).IsPunct(")"))
        End Function

        Private Function TypeText(pArg As List(Of SqlToken)) As String
            Return String.Concat(pArg.Select(Function(x) x.Text)).ToUpperInvariant
        End Function

        ''' <summary>Rewrites the function calls SQLite lacks or spells otherwise; arguments are rewritten first.</summary>
        Private Function RewriteFunctions(pList As List(Of SqlToken), pOriginal As String) As List(Of SqlToken)
            Dim lstOut As New List(Of SqlToken)
            Dim i As Integer = 0
            While i < pList.Count
                Dim t As SqlToken = pList(i)
                If t.Kind = SqlTokenKind.Word AndAlso i + 1 < pList.Count AndAlso pList(i + 1).IsPunct("(") AndAlso Not (i > 0 AndAlso pList(i - 1).IsPunct(".")) Then
                    Dim intClose As Integer = FindMatch(pList, i + 1)
                    Dim lstNew As List(Of SqlToken) = RewriteCall(t, SplitArgs(pList, i + 2, intClose - 1), pOriginal)
                    If lstNew IsNot Nothing Then
                        lstOut.AddRange(lstNew)
                        i = intClose + 1
                        Continue While
                    End If
                End If
                lstOut.Add(t)
                i += 1
            End While
            Return lstOut
        End Function

        Private Function CallTokens(pName As String, pSpace As Boolean, pArgs As IEnumerable(Of List(Of SqlToken)), pOriginal As String) As List(Of SqlToken)
            Dim lst As New List(Of SqlToken) From {New SqlToken(SqlTokenKind.Word, pName, pSpace), P("(")}
            Dim blnFirst As Boolean = True
            For Each a As List(Of SqlToken) In pArgs
                If Not blnFirst Then lst.Add(P(","))
                lst.AddRange(RewriteFunctions(a, pOriginal))
                blnFirst = False
            Next
            lst.Add(P(")"))
            Return lst
        End Function

        Private Function RewriteCall(pName As SqlToken, pArgs As List(Of List(Of SqlToken)), pOriginal As String) As List(Of SqlToken)
            Dim sp As Boolean = pName.Space
            Select Case pName.Upper
                Case "CONVERT"
                    If pArgs.Count >= 2 AndAlso IsTypeSpec(pArgs(0)) Then
                        ' T-SQL CONVERT(type, expr[, style])
                        Dim lst As New List(Of List(Of SqlToken)) From {New List(Of SqlToken) From {S(TypeText(pArgs(0)))}}
                        lst.AddRange(pArgs.Skip(1))
                        Return CallTokens("TSQL_CONVERT", sp, lst, pOriginal)
                    End If
                    If pArgs.Count = 2 AndAlso pArgs(1).Count = 1 AndAlso pArgs(1)(0).Upper.StartsWith("SQL_") Then
                        ' Pervasive CONVERT(expr, SQL_type)
                        Return CallTokens("PSQL_CONVERT", sp, {pArgs(0), New List(Of SqlToken) From {S(pArgs(1)(0).Upper)}}, pOriginal)
                    End If
                    Throw New SqlNotSupportedException("this CONVERT form", pOriginal)
                Case "CAST"
                    If pArgs.Count <> 1 Then Throw New SqlNotSupportedException("this CAST form", pOriginal)
                    Dim a As List(Of SqlToken) = pArgs(0)
                    Dim intAs As Integer = -1, intDepth As Integer = 0
                    For k As Integer = 0 To a.Count - 1
                        If a(k).IsPunct("(") Then intDepth += 1
                        If a(k).IsPunct(")") Then intDepth -= 1
                        If intDepth = 0 AndAlso a(k).IsWord("AS") Then intAs = k
                    Next
                    If intAs < 1 OrElse intAs = a.Count - 1 Then Throw New SqlNotSupportedException("this CAST form", pOriginal)
                    Dim lstType As List(Of SqlToken) = a.GetRange(intAs + 1, a.Count - intAs - 1)
                    Dim lstExpr As List(Of SqlToken) = a.GetRange(0, intAs)
                    If CastToConvert.Contains(lstType(0).Text) Then
                        Return CallTokens("TSQL_CONVERT", sp, {New List(Of SqlToken) From {S(TypeText(lstType))}, lstExpr}, pOriginal)
                    End If
                    Dim lstOut As New List(Of SqlToken) From {New SqlToken(SqlTokenKind.Word, "CAST", sp), P("(")}
                    lstOut.AddRange(RewriteFunctions(lstExpr, pOriginal))
                    lstOut.Add(W("AS"))
                    lstOut.AddRange(lstType)
                    lstOut.Add(P(")"))
                    Return lstOut
                Case "IF"
                    ' Pervasive IF(condition, a, b); statement-level IF never reaches here.
                    Return CallTokens("iif", sp, pArgs, pOriginal)
                Case "LEFT"
                    ' LEFT(s, n) is substr(s, 1, n).
                    Return CallTokens("substr", sp, {pArgs(0), New List(Of SqlToken) From {New SqlToken(SqlTokenKind.Number, "1")}, pArgs(1)}, pOriginal)
                Case "NOW"
                    Return CallTokens("GETDATE", sp, pArgs, pOriginal)
                Case "SCOPE_IDENTITY"
                    Return New List(Of SqlToken) From {New SqlToken(SqlTokenKind.Word, "last_insert_rowid", sp), P("("), P(")")}
                Case "DATEADD"
                    If pArgs.Count >= 2 AndAlso pArgs(0).Count = 1 AndAlso pArgs(0)(0).Kind = SqlTokenKind.Word Then
                        Dim lst As New List(Of List(Of SqlToken)) From {New List(Of SqlToken) From {S(pArgs(0)(0).Upper)}}
                        lst.AddRange(pArgs.Skip(1))
                        Return CallTokens("DATEADD", sp, lst, pOriginal)
                    End If
                    Return Nothing
            End Select
            Return Nothing
        End Function

#Region "+ on strings"
        Private Function IsOperandEnd(t As SqlToken) As Boolean
            Return t.Kind <> SqlTokenKind.Punct OrElse t.Text = ")"
        End Function

        Private Function OperandStart(pList As List(Of SqlToken), pEnd As Integer) As Integer
            Dim s As Integer = pEnd
            If pList(s).IsPunct(")") Then
                s = FindMatch(pList, s)
                If s > 0 AndAlso pList(s - 1).Kind = SqlTokenKind.Word AndAlso Not StatementWords.Contains(pList(s - 1).Text) AndAlso Not ExpressionWords.Contains(pList(s - 1).Text) AndAlso Not pList(s - 1).IsWord("EXISTS", "FROM", "JOIN", "AS") Then s -= 1
            End If
            While s >= 2 AndAlso pList(s - 1).IsPunct(".") AndAlso (pList(s - 2).Kind = SqlTokenKind.Word OrElse pList(s - 2).Kind = SqlTokenKind.QIdent)
                s -= 2
            End While
            Return s
        End Function

        Private Function OperandEnd(pList As List(Of SqlToken), pStart As Integer) As Integer
            If pStart >= pList.Count Then Return -1
            Dim t As SqlToken = pList(pStart)
            If t.IsPunct("(") Then Return FindMatch(pList, pStart)
            If t.Kind = SqlTokenKind.Punct Then Return -1
            If t.Kind = SqlTokenKind.Word AndAlso pStart + 1 < pList.Count AndAlso pList(pStart + 1).IsPunct("(") Then Return FindMatch(pList, pStart + 1)
            Dim e As Integer = pStart
            While e + 2 < pList.Count AndAlso pList(e + 1).IsPunct(".") AndAlso (pList(e + 2).Kind = SqlTokenKind.Word OrElse pList(e + 2).Kind = SqlTokenKind.QIdent)
                e += 2
            End While
            Return e
        End Function

        Private Function IsTextOperand(pList As List(Of SqlToken), pStart As Integer, pEnd As Integer, pColumnType As Func(Of String, String)) As Boolean
            Dim t As SqlToken = pList(pStart)
            If pStart = pEnd Then
                If t.Kind = SqlTokenKind.Str Then
                    Dim d As Double
                    Return Not Double.TryParse(Unquote(t.Text), NumberStyles.Float, CultureInfo.InvariantCulture, d)
                End If
                If t.Kind = SqlTokenKind.Word OrElse t.Kind = SqlTokenKind.QIdent Then Return pColumnType(t.Name) = "TEXT"
                Return False
            End If
            If pList(pEnd).Kind = SqlTokenKind.Word OrElse pList(pEnd).Kind = SqlTokenKind.QIdent Then
                ' alias.column
                If pList(pEnd - 1).IsPunct(".") Then Return pColumnType(pList(pEnd).Name) = "TEXT"
            End If
            ' The text functions the program adds to: STR(n) and CAST(x AS VARCHAR(n)).
            If t.IsWord("STR") Then Return True
            Return t.IsWord("CAST") AndAlso Regex.IsMatch(Render(pList.GetRange(pStart, pEnd - pStart + 1)).ToUpperInvariant, "\bAS\s+N?(VAR)?CHAR\b|\bAS\s+N?TEXT\b")
        End Function

        ''' <summary>
        ''' T-SQL "+" joins strings when one side is text; SQLite's "+" always adds numbers. A "+" becomes "||" when one of its
        ''' operands is a string literal, STR(), a CAST to text or a text column, or when the expression to its left already is text.
        ''' </summary>
        Private Sub RewriteConcatenation(pList As List(Of SqlToken), pColumnType As Func(Of String, String))
            For k As Integer = 1 To pList.Count - 2
                If Not pList(k).IsPunct("+") OrElse Not IsOperandEnd(pList(k - 1)) Then Continue For
                Dim intLeft As Integer = OperandStart(pList, k - 1)
                Dim intRightEnd As Integer = OperandEnd(pList, k + 1)
                If intRightEnd < 0 Then Continue For
                Dim blnText As Boolean = (intLeft > 0 AndAlso pList(intLeft - 1).IsPunct("||")) OrElse
                    IsTextOperand(pList, intLeft, k - 1, pColumnType) OrElse IsTextOperand(pList, k + 1, intRightEnd, pColumnType)
                If blnText Then pList(k) = New SqlToken(SqlTokenKind.Punct, "||", True)
            Next
        End Sub
#End Region

#Region "Date literals"
        ' d/M/yy[yy] or yyyy-M-d in any order of the culture, with an optional time (not e.g. an SSN like 123-45-6789).
        Private ReadOnly DateLike As New Regex("^\s*(?:\d{1,2}[-/.]\d{1,2}[-/.](?:\d{4}|\d{2})|\d{4}[-/.]\d{1,2}[-/.]\d{1,2})(?:[ T]+\d{1,2}:\d{2}(?::\d{2}(?:[.,]\d{1,7})?)?(?:\s*[AaPp]\.?[Mm]\.?)?)?\s*$", RegexOptions.Compiled)
        Private ReadOnly TimeLike As New Regex("^\s*\d{1,2}:\d{2}(?::\d{2}(?:\.\d{1,7})?)?\s*$", RegexOptions.Compiled)
        Private ReadOnly IsoDate As New Regex("^\d{4}-\d{2}-\d{2}(?:[ T]\d{2}:\d{2}(?::\d{2}(?:\.\d{1,7})?)?)?$", RegexOptions.Compiled)

        ''' <summary>
        ''' A date literal written with the culture's Date.ToString (e.g. '8/25/2021 3:00:00 PM') becomes 'yyyy-MM-dd HH:mm:ss'
        ''' ('yyyy-MM-dd' without a time), the form the stand-in stores dates in. A literal compared with a CONVERT to text
        ''' (e.g. CONVERT(VARCHAR(10), d, 101) = '...') is text and stays as it is.
        ''' </summary>
        Private Sub NormaliseDateLiterals(pList As List(Of SqlToken), pColumnType As Func(Of String, String))
            For k As Integer = 0 To pList.Count - 1
                If pList(k).Kind <> SqlTokenKind.Str Then Continue For
                Dim strText As String = Unquote(pList(k).Text)
                If Not DateLike.IsMatch(strText) Then Continue For
                Dim strPartner As String = ComparedWith(pList, k, pColumnType)
                If strPartner = "TEXT" Then Continue For
                Dim strNew As String = NormaliseDateText(strText)
                ' A date without a time compared with a date-and-time means midnight, as SQL Server reads it.
                If strNew IsNot Nothing AndAlso strNew.Length = 10 AndAlso strPartner = "DATETIME" Then strNew &= " 00:00:00"
                If strNew IsNot Nothing AndAlso strNew <> strText Then pList(k) = New SqlToken(SqlTokenKind.Str, Quote(strNew), pList(k).Space)
            Next
        End Sub

        Friend Function NormaliseDateText(pText As String) As String
            Dim strText As String = pText.Trim
            If IsoDate.IsMatch(strText) Then Return strText.Replace("T"c, " "c)
            Dim d As Date
            If Date.TryParse(strText, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, d) OrElse
               Date.TryParse(strText, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then
                Return d.ToString(If(strText.Contains(":"), DATEFORMAT, "yyyy-MM-dd"), CultureInfo.InvariantCulture)
            End If
            Return Nothing
        End Function

        '''<summary>The kind of an operand: TEXT (a CONVERT to text with a style), DATETIME, DATE or a column's kind; "" when unknown.</summary>
        Private Function OperandKind(pList As List(Of SqlToken), pStart As Integer, pEnd As Integer, pColumnType As Func(Of String, String)) As String
            If pStart < 0 OrElse pEnd >= pList.Count OrElse pEnd < pStart Then Return ""
            Dim t As SqlToken = pList(pStart)
            If pEnd > pStart + 2 AndAlso t.Kind = SqlTokenKind.Word AndAlso pList(pStart + 1).IsPunct("(") Then
                Select Case t.Upper
                    Case "TSQL_CONVERT"
                        Dim lstArgs As List(Of List(Of SqlToken)) = SplitArgs(pList, pStart + 2, pEnd - 1)
                        Dim strType As String = If(lstArgs.Count > 0 AndAlso lstArgs(0).Count = 1, Unquote(lstArgs(0)(0).Text).ToUpperInvariant, "")
                        If strType.Contains("CHAR") Then Return If(lstArgs.Count >= 3, "TEXT", "")
                        If strType = "DATETIME" Then Return "DATETIME"
                        If strType = "DATE" Then Return "DATE"
                        Return ""
                    Case "GETDATE", "DATEADD"
                        Return "DATETIME"
                End Select
                Return ""
            End If
            If pList(pEnd).Kind = SqlTokenKind.Word OrElse pList(pEnd).Kind = SqlTokenKind.QIdent Then
                If pStart = pEnd OrElse pList(pEnd - 1).IsPunct(".") Then Return pColumnType(pList(pEnd).Name)
            End If
            Return ""
        End Function

        '''<summary>The kind of what the literal at k is compared with (=, <>, <, >, <=, >=).</summary>
        Private Function ComparedWith(pList As List(Of SqlToken), k As Integer, pColumnType As Func(Of String, String)) As String
            Dim ops As String() = {"=", "<>", "<", ">", "<=", ">="}
            If k >= 2 AndAlso pList(k - 1).Kind = SqlTokenKind.Punct AndAlso ops.Contains(pList(k - 1).Text) AndAlso IsOperandEnd(pList(k - 2)) Then
                Return OperandKind(pList, OperandStart(pList, k - 2), k - 2, pColumnType)
            End If
            If k + 2 < pList.Count AndAlso pList(k + 1).Kind = SqlTokenKind.Punct AndAlso ops.Contains(pList(k + 1).Text) Then
                Return OperandKind(pList, k + 2, OperandEnd(pList, k + 2), pColumnType)
            End If
            Return ""
        End Function
#End Region
#End Region

#Region "Values"
        Private ReadOnly DateFormats As String() = {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm", "yyyy-MM-dd",
            "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm", "yyyyMMdd", "HH:mm:ss", "HH:mm:ss.FFFFFFF", "HH:mm"}

        ''' <summary>A stored date (text, DateTime, or a T-SQL day number counted from 1900-01-01) as a Date; Nothing when it is none.</summary>
        Friend Function ToDate(pValue As Object) As Date?
            If pValue Is Nothing OrElse IsDBNull(pValue) Then Return Nothing
            If TypeOf pValue Is Date Then Return CDate(pValue)
            If TypeOf pValue Is Long OrElse TypeOf pValue Is Integer OrElse TypeOf pValue Is Double OrElse TypeOf pValue Is Decimal Then
                Return #1/1/1900#.AddDays(Convert.ToDouble(pValue, CultureInfo.InvariantCulture))
            End If
            Dim strText As String = Convert.ToString(pValue, CultureInfo.InvariantCulture).Trim
            If strText = "" Then Return #1/1/1900#
            Dim d As Date
            If Date.TryParseExact(strText, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                If d.Date = Date.Today AndAlso Not strText.Contains("-") Then d = #1/1/1900#.Add(d.TimeOfDay)
                Return d
            End If
            If Date.TryParse(strText, CultureInfo.CurrentCulture, DateTimeStyles.None, d) OrElse Date.TryParse(strText, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Return Nothing
        End Function

        Friend Function FormatDate(pDate As Date) As String
            Return pDate.ToString(DATEFORMAT, CultureInfo.InvariantCulture)
        End Function

        Private Function ToText(pValue As Object) As String
            If TypeOf pValue Is Date Then Return FormatDate(CDate(pValue))
            Return Convert.ToString(pValue, CultureInfo.InvariantCulture)
        End Function

        Private Function IsNull(pValue As Object) As Boolean
            Return pValue Is Nothing OrElse IsDBNull(pValue)
        End Function

        Private Function ToNumber(pValue As Object) As Object
            If TypeOf pValue Is Long OrElse TypeOf pValue Is Double Then Return pValue
            Dim d As Double
            If Double.TryParse(ToText(pValue).Trim, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Dim dte As Date? = ToDate(pValue)
            If dte.HasValue Then Return (dte.Value - #1/1/1900#).TotalDays
            Return DBNull.Value
        End Function

        ''' <summary>T-SQL DATEADD(part, n, date) for the parts the program adds (seconds, minutes).</summary>
        Friend Function FnDateAdd(pPart As Object, pNumber As Object, pDate As Object) As Object
            Dim dte As Date? = ToDate(pDate)
            If Not dte.HasValue OrElse IsNull(pNumber) Then Return DBNull.Value
            Dim n As Integer = CInt(Math.Truncate(Convert.ToDouble(ToNumber(pNumber), CultureInfo.InvariantCulture)))
            ' Only the minute and second parts are handled. Any other part that SQL Server's
            ' DATEADD accepts, such as DAY or HOUR, throws ArgumentException here.
            Select Case CStr(pPart).ToUpperInvariant
                Case "MINUTE", "MI", "N" : Return FormatDate(dte.Value.AddMinutes(n))
                Case "SECOND", "SS", "S" : Return FormatDate(dte.Value.AddSeconds(n))
            End Select
            Throw New ArgumentException("Unknown date part " & CStr(pPart))
        End Function

        ''' <summary>T-SQL CONVERT(type, value[, style]) and CAST(value AS type) for the types the program converts to, on values as the stand-in stores them.</summary>
        Friend Function FnConvert(pArgs() As Object) As Object
            Dim strType As String = CStr(pArgs(0)).ToUpperInvariant
            Dim oValue As Object = If(pArgs.Length > 1, pArgs(1), DBNull.Value)
            If IsNull(oValue) Then Return DBNull.Value
            Dim intStyle As Integer = If(pArgs.Length > 2 AndAlso Not IsNull(pArgs(2)), CInt(pArgs(2)), -1)
            Dim intLen As Integer = -1
            Dim m As Match = Regex.Match(strType, "\((-?\d+)")
            If m.Success Then intLen = CInt(m.Groups(1).Value)
            Dim strBase As String = Regex.Replace(strType, "\(.*$", "").Trim
            Select Case strBase
                Case "VARCHAR"
                    ' A style formats a date (stored as text here); without one the value's text is kept.
                    Dim dte As Date? = Nothing
                    If intStyle >= 0 AndAlso TypeOf oValue Is String AndAlso (DateLike.IsMatch(CStr(oValue)) OrElse TimeLike.IsMatch(CStr(oValue))) Then dte = ToDate(oValue)
                    Dim strText As String = If(dte.HasValue, FormatStyle(dte.Value, intStyle), ToText(oValue))
                    ' Without a length, intLen stays -1 and the whole text is returned. SQL
                    ' Server's CONVERT and CAST to VARCHAR without a length instead cut the result
                    ' to 30 characters.
                    If intLen > 0 AndAlso strText.Length > intLen Then strText = strText.Substring(0, intLen)
                    Return strText
                Case "DATETIME"
                    Dim dte As Date? = ToDate(oValue)
                    If Not dte.HasValue Then Throw New FormatException("Conversion failed when converting '" & ToText(oValue) & "' to datetime.")
                    ' The result keeps whole seconds only, because FormatDate drops the fraction.
                    ' SQL Server's datetime keeps it to about 1/300 second, so '2021-08-25
                    ' 12:00:00.500' comes back here as '2021-08-25 12:00:00'.
                    Return FormatDate(dte.Value)
                Case "DATE"
                    Dim dte As Date? = ToDate(oValue)
                    If Not dte.HasValue Then Throw New FormatException("Conversion failed when converting '" & ToText(oValue) & "' to date.")
                    Return dte.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                Case "FLOAT"
                    Dim o As Object = ToNumber(oValue)
                    If IsNull(o) Then Return DBNull.Value
                    Return Convert.ToDouble(o, CultureInfo.InvariantCulture)
                Case "VARBINARY"
                    If TypeOf oValue Is Long Then
                        Dim arr As Byte() = BitConverter.GetBytes(CLng(oValue))
                        Array.Reverse(arr)
                        Dim n As Integer = If(intLen > 0, Math.Min(intLen, 8), 8)
                        Return arr.Skip(8 - n).ToArray
                    End If
                    Return Encoding.Default.GetBytes(ToText(oValue))
            End Select
            Return oValue
        End Function

        ''' <summary>The CONVERT styles the program uses: 101 (mm/dd/yyyy), 108 (hh:mi:ss), 121 (yyyy-mm-dd hh:mi:ss.mmm).</summary>
        Private Function FormatStyle(pDate As Date, pStyle As Integer) As String
            ' Only styles 101, 108 and 121 are formatted. Any other style that SQL Server
            ' supports, such as 103 or 112, throws SqlNotSupportedException here.
            Select Case pStyle
                Case 101 : Return pDate.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
                Case 108 : Return pDate.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
                Case 121 : Return pDate.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
            End Select
            Throw New SqlNotSupportedException("CONVERT style " & pStyle, "")
        End Function

        ''' <summary>Pervasive CONVERT(value, SQL_type) for the types the program converts to.</summary>
        Friend Function FnPervasiveConvert(pValue As Object, pType As Object) As Object
            If IsNull(pValue) Then Return DBNull.Value
            Select Case CStr(pType).ToUpperInvariant
                Case "SQL_CHAR", "SQL_VARCHAR"
                    Return ToText(pValue)
                Case "SQL_TIMESTAMP"
                    Dim d As Date? = ToDate(pValue)
                    Return If(d.HasValue, CObj(FormatDate(d.Value)), ToText(pValue))
                Case "SQL_INTEGER"
                    Dim o As Object = ToNumber(pValue)
                    Return If(IsNull(o), o, CObj(CLng(Math.Truncate(Convert.ToDouble(o, CultureInfo.InvariantCulture)))))
            End Select
            Throw New SqlNotSupportedException("CONVERT to " & CStr(pType), "")
        End Function

        ''' <summary>T-SQL STR(n): n rounded to a whole number, right-aligned in 10 characters.</summary>
        Friend Function FnStr(pValue As Object) As Object
            If IsNull(pValue) Then Return DBNull.Value
            Dim dbl As Double = Convert.ToDouble(ToNumber(pValue), CultureInfo.InvariantCulture)
            Dim strText As String = Math.Round(dbl, MidpointRounding.AwayFromZero).ToString("F0", CultureInfo.InvariantCulture)
            If strText.Length > 10 Then Return New String("*"c, 10)
            Return strText.PadLeft(10)
        End Function

        Friend Function FnConcat(pArgs() As Object) As Object
            Return String.Concat(pArgs.Select(Function(x) If(IsNull(x), "", ToText(x))))
        End Function

        ''' <summary>Pervasive MINUTE(t)/SECOND(t): pPart of the stored date or time.</summary>
        Friend Function FnPart(pValue As Object, pPart As Func(Of Date, Integer)) As Object
            Dim d As Date? = ToDate(pValue)
            If Not d.HasValue Then Return DBNull.Value
            Return CLng(pPart(d.Value))
        End Function
#End Region

#Region "SQLite functions"
        Private m_blnRegistered As Boolean = False
        Private ReadOnly m_objLock As New Object

        ''' <summary>Registers the T-SQL/Pervasive functions; must run before the first connection opens.</summary>
        Friend Sub RegisterFunctions()
            SyncLock m_objLock
                If m_blnRegistered Then Return
                For Each t As Type In {GetType(SqlFnGetDate), GetType(SqlFnDateAdd), GetType(SqlFnMinute), GetType(SqlFnSecond), GetType(SqlFnStr),
                                       GetType(SqlFnConcat), GetType(SqlFnConvert), GetType(SqlFnPervasiveConvert)}
                    SqliteFunction.RegisterFunction(t)
                Next
                m_blnRegistered = True
            End SyncLock
        End Sub
#End Region
    End Module

#Region "SQLite function classes"
    <SqliteFunction(Name:="GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Friend Class SqlFnGetDate
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            ' The current time comes back as text in whole seconds, while SQL Server's GETDATE
            ' returns a datetime with fractional seconds.
            Return SqlDialect.FormatDate(Date.Now)
        End Function
    End Class
    <SqliteFunction(Name:="DATEADD", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Friend Class SqlFnDateAdd
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return SqlDialect.FnDateAdd(args(0), args(1), args(2))
        End Function
    End Class
    <SqliteFunction(Name:="MINUTE", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class SqlFnMinute
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return SqlDialect.FnPart(args(0), Function(d) d.Minute)
        End Function
    End Class
    <SqliteFunction(Name:="SECOND", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class SqlFnSecond
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return SqlDialect.FnPart(args(0), Function(d) d.Second)
        End Function
    End Class
    ''' <summary>
    ''' STR is registered for one argument only, so the length and decimals arguments that SQL
    ''' Server's STR accepts cannot be passed here. The one-argument form matches SQL Server's
    ''' defaults of length 10 and no decimals.
    ''' </summary>
    <SqliteFunction(Name:="STR", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class SqlFnStr
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return SqlDialect.FnStr(args(0))
        End Function
    End Class
    <SqliteFunction(Name:="CONCAT", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Friend Class SqlFnConcat
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return SqlDialect.FnConcat(args)
        End Function
    End Class
    <SqliteFunction(Name:="TSQL_CONVERT", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Friend Class SqlFnConvert
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return SqlDialect.FnConvert(args)
        End Function
    End Class
    <SqliteFunction(Name:="PSQL_CONVERT", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class SqlFnPervasiveConvert
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return SqlDialect.FnPervasiveConvert(args(0), args(1))
        End Function
    End Class
#End Region

End Namespace
