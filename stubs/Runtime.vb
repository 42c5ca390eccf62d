' Stand-in for the host's runtime (Mellaria.SAF.SAFTypeLibNET): a connection, server and objects
' that keep their data in an SQLite database made from schema.sql. The plug-ins' SQL, written for
' the host's database, is turned into SQLite before it runs.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET

    Partial Public Class SAFConnect
        Implements ISAFConnect, ISAFServer

        Public ReadOnly Db As SqliteConnection
        Private ReadOnly mFileName As String
        Private ReadOnly mUserID As Integer

        ''' <summary>Opens the database file, creating it from schema.sql beside this assembly when it doesn't exist.</summary>
        Public Sub New(FileName As String, Optional UserID As Integer = 1)
            Dim isNew As Boolean = Not IO.File.Exists(FileName)
            mFileName = FileName
            mUserID = UserID
            Db = New SqliteConnection("Data Source=" & FileName & ";Version=3")
            Db.Open()
            If isNew Then
                Dim schema As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(SAFConnect).Assembly.Location), "schema.sql")
                Run(IO.File.ReadAllText(schema))
            End If
        End Sub

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
            Get
                Return mUserID
            End Get
        End Property

        Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
            Get
                Return Me
            End Get
        End Property

        ''' <summary>Runs SQLite text with named values as parameters; returns the rows changed.</summary>
        Public Function Run(SQL As String, ParamArray Values() As Object) As Integer
            Using cmd As SqliteCommand = Command(SQL, Values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function Command(SQL As String, ParamArray Values() As Object) As SqliteCommand
            Dim cmd As New SqliteCommand(SQL, Db)
            For i As Integer = 0 To Values.Length - 1
                Dim value As Object = Values(i)
                If TypeOf value Is Date Then value = CDate(value).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                cmd.Parameters.AddWithValue("@p" & i, If(value, DBNull.Value))
            Next
            Return cmd
        End Function

        Public Function GetUserOption(UserID As Integer, Category As String, Name As String, Optional DefaultValue As Object = Nothing, Optional Refresh As Boolean = True) As Object Implements ISAFConnect.GetUserOption
            Dim rs As New SAFObject(Me, "", Command("select OptValue from SAFUserOption where Category=@p0 and Name=@p1 and (IDSAFUser=@p2 or IDSAFUser is null) order by IDSAFUser is null", Category, Name, UserID))
            Return If(rs.EOF, DefaultValue, rs("OptValue"))
        End Function

        Public Function GetOption(UserID As Integer, Category As String, Name As String, Optional DefaultValue As Object = Nothing, Optional Refresh As Boolean = True) As Object Implements ISAFConnect.GetOption
            Dim rs As New SAFObject(Me, "", Command("select OptValue from SAFOption where Category=@p0 and Name=@p1", Category, Name))
            Return If(rs.EOF, DefaultValue, rs("OptValue"))
        End Function

        Public Function GetAudit(UserID As Integer, Category As String, Name As String, DefaultValue As Integer, Mask As Integer) As Integer Implements ISAFConnect.GetAudit
            Dim value As Object = GetOption(UserID, Category, Name)
            Return If(value Is Nothing, DefaultValue, CInt(value) And Mask)
        End Function

        Public Sub WriteLog(Action As LogActionEnum, SAFType As String, ID As Integer, Text As String, DocNo As String, DocDate As Integer) Implements ISAFConnect.WriteLog
            Run("insert into SAFLog (TS, Action, Description, SAFType, RecID, IDSAFUser) values (@p0, @p1, @p2, @p3, @p4, @p5)", Now, CInt(Action), Text, SAFType, ID, mUserID)
        End Sub

        Public Function ExecuteSQL(SQL As String, Optional Mode As SQLExecuteEnum = SQLExecuteEnum.SQLExecuteDefault) As Object Implements ISAFConnect.ExecuteSQL
            Return Run(ToSQLite(SQL))
        End Function

        Public ReadOnly Property Attributes(Attribute As ISAFConnectAttributeEnum) As Object Implements ISAFConnect.Attributes
            Get
                Return mFileName
            End Get
        End Property

        ''' <summary>A Name with a blank in it is SQL; else it is a type, read with the filter and order.</summary>
        Public Function InitObject(Name As String, Optional Fields As String = "", Optional Filter As String = "", Optional Order As String = "", Optional RecordSetType As SAFRecordSetType = SAFRecordSetType.SAFDynaRecordSet) As ISAFObject Implements ISAFServer.InitObject
            If Trim(Name).Contains(" ") Then
                Return New SAFObject(Me, "", Command(ToSQLite(Name)))
            End If
            Return New SAFObject(Me, Name, Filter:=Filter, Order:=Order)
        End Function

        Public Function NewObject(Type As String) As ISAFObject Implements ISAFServer.NewObject
            Return New SAFObject(Me, Type, Filter:="0=1")
        End Function

        Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
            Return New SAFParams
        End Function

        ''' <summary>The host's dictionary isn't rebuilt: the text comes back as given.</summary>
        Public Function Translate(Text As String, FromLanguage As SAFLanguageEnum, ToLanguage As SAFLanguageEnum) As String Implements ISAFServer.Translate
            Return Text
        End Function

        Public Function TableExists(Name As String) As Boolean
            Return New SAFObject(Me, "", Command("select name from sqlite_master where name=@p0", Name)).Count > 0
        End Function

        ''' <summary>Turns the host database's SQL into SQLite, leaving string literals as they are.</summary>
        Public Shared Function ToSQLite(SQL As String) As String
            Dim literals As New List(Of String)
            ' Mask the literals (dropping the N prefix) so that the rules below see only SQL.
            Dim text As String = Regex.Replace(SQL, "(?:\bN)?('(?:[^']|'')*')", Function(m)
                                                                                 literals.Add(m.Groups(1).Value)
                                                                                 Return ChrW(1) & (literals.Count - 1) & ChrW(2)
                                                                             End Function)
            text = Regex.Replace(text, "with\s*\(\s*nolock\s*\)", "", RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "\bgetdate\s*\(\s*\)", "datetime('now','localtime')", RegexOptions.IgnoreCase)
            Dim top As Match = Regex.Match(text, "^\s*select\s+top\s+(\d+)\s", RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "\btop\s+\d+\s", "", RegexOptions.IgnoreCase)
            If top.Success Then text = text & " limit " & top.Groups(1).Value
            text = Regex.Replace(text, "\+(\s*" & ChrW(1) & ")", "||$1")
            text = Regex.Replace(text, "(" & ChrW(2) & "\s*)\+", "$1||")
            text = ReplaceCalls(text, "left", Function(args) "substr(" & args(0) & ",1," & args(1) & ")")
            text = ReplaceCalls(text, "convert", Function(args) args(1))
            text = UpdateFrom(text)
            Return Regex.Replace(text, ChrW(1) & "(\d+)" & ChrW(2), Function(m) literals(CInt(m.Groups(1).Value)))
        End Function

        ''' <summary>Rewrites each call of a function whose name is not SQLite's, splitting its arguments at the top level.</summary>
        Private Shared Function ReplaceCalls(text As String, name As String, rewrite As Func(Of List(Of String), String)) As String
            Dim m As Match = Regex.Match(text, "\b" & name & "\s*\(", RegexOptions.IgnoreCase)
            Do While m.Success
                Dim args As New List(Of String), depth As Integer = 0, start As Integer = m.Index + m.Length, i As Integer = start
                Do
                    Dim c As Char = text(i)
                    If c = "("c Then
                        depth += 1
                    ElseIf c = ")"c AndAlso depth > 0 Then
                        depth -= 1
                    ElseIf (c = ","c OrElse c = ")"c) AndAlso depth = 0 Then
                        args.Add(text.Substring(start, i - start))
                        start = i + 1
                        If c = ")"c Then Exit Do
                    End If
                    i += 1
                Loop
                Dim replacement As String = rewrite(args.Select(Function(a) ReplaceCalls(a, name, rewrite)).ToList())
                text = text.Substring(0, m.Index) & replacement & text.Substring(i + 1)
                m = Regex.Match(text, "\b" & name & "\s*\(", RegexOptions.IgnoreCase)
            Loop
            Return text
        End Function

        ''' <summary>"update A set … from T A join … where …" becomes SQLite's "update T as A set … from … where …".</summary>
        Private Shared Function UpdateFrom(text As String) As String
            Dim m As Match = Regex.Match(text, "^\s*update\s+(\w+)\s+set\s+(.*?)\s+from\s+(.*?)\s+where\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Return text
            Dim aliasName As String = m.Groups(1).Value, source As String = m.Groups(3).Value, where As String = m.Groups(4).Value
            Dim joined As Match = Regex.Match(source, "\s+(?:inner\s+)?join\s+(\w+)\s+" & aliasName & "\s+on\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim table As String
            If joined.Success Then
                table = joined.Groups(1).Value
                source = source.Substring(0, joined.Index)
                where = joined.Groups(2).Value & " and " & where
            Else
                Dim listed As Match = Regex.Match(source, "(^|,)\s*(\w+)\s+" & aliasName & "\s*(,|$)", RegexOptions.IgnoreCase)
                If Not listed.Success Then Return text
                table = listed.Groups(2).Value
                source = source.Remove(listed.Index, listed.Length).Trim().Trim(","c)
            End If
            Return "update " & table & " as " & aliasName & " set " & m.Groups(2).Value & " from " & source & " where " & where
        End Function

    End Class

End Namespace
