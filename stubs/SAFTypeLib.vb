' Stand-in for the ERP server's type library SAFTypeLib: the enums and interfaces with the members
' that src/ calls, and a plain server over SQLite (see README and ../shared/STANDIN.md).
Option Compare Text

Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace SAFTypeLib

    Public Enum SAFRecordSetType
        SAFOBJECT_NORMAL
        SAFOBJECT_LIST
        SORSETOPTION_OPTIONREADONLY
        efrsAdoForwardOnly
        efrsAdoKeysetUpd
        efrsAdoStatic
        enumDynamicRecordSet
        saftypeADOStatic
        srsAlias
        ssRSTdynamic
        ssRSTsnapshot
    End Enum

    Public Enum SQLExecuteEnum
        SQLEXEC_DEFAULT = 0
        enumNormalSQLExecution = 1
        seOnlyExecute = 2
        enumQuerySQL = 3
        SQLEXEC_NOTRANS = 4
        enumUpdateSQLExecution = 5
    End Enum

    Public Enum DBTypeEnum
        MSSQL
        SDB_Access
        ssDBorcl
    End Enum

    Public Enum SAFLanguageEnum
        enumLangDefault = 0
        enumLangEng = 1
        SL_ENG = 3
        SL_RUS = 5
    End Enum

    Public Enum ISAFObjectAttributeEnum
        enumObjectName = 1
        saAttrObjType
        enumID
        enumErrDescription
        saftypeAttRemoveSortOldBookmark
        ssOAsetAllLevels
    End Enum

    Public Enum ISAFConnectAttributeEnum
        ssCoSetIDall = 20
    End Enum

    Public Enum SAFServerAttributeEnum
        SRVATTR_ISSQL
        SRVATTR_READONLY_SECURITY_OVERIDE
    End Enum

    Public Enum SAFFindDirectionEnum
        enumFindFirst
    End Enum

    Public Enum LogActionEnum
        enumAggr
    End Enum

    Public Enum ISAFSearchEnum
        saftypeNext = 1
        saftypePrev = 2
    End Enum

    Public Enum ISAFScopeEnum
        saftypeScope_System = 0
        saftypeScope_System_Branch = 1
    End Enum

    Public Enum SAFMsgBoxStyle
        sbsOKOnly = 0
        sbsYesNo = 4
    End Enum

    Public Enum SAFMsgBoxResult
        sbrOK = 1
        sbrYes = 6
        sbrNo = 7
    End Enum

    Public Enum enuSAFNotifies
        sntMessage
        sntRepaint
    End Enum

    Public Interface ISAFParams
        Property Item(ByVal Key As String) As Object
        Sub let_Item(ByVal Key As String, ByVal Value As Object)
        Function Exists(ByVal Key As String) As Boolean
        ReadOnly Property Count As Integer
        Property ParamsValue(ByVal Key As String) As Object
        Function ParamsObject(ByVal Key As String) As ISAFParams
    End Interface

    Public Interface ISAFCallback
        Function MsgBox(ByVal ID As Integer, ByVal Text As String, Optional ByVal Style As SAFMsgBoxStyle = SAFMsgBoxStyle.sbsOKOnly) As SAFMsgBoxResult
        Sub Notify(ByVal ID As Integer, ByVal Kind As enuSAFNotifies, Optional ByVal Text As String = "", Optional ByVal Value As Integer = 0)
    End Interface

    Public Interface ISAFField
        ReadOnly Property Name As String
        ReadOnly Property FType As Integer
    End Interface

    Public Interface ISAFFields
        Inherits IEnumerable
        Function Exists(ByVal Name As String) As Boolean
        Function Item(ByVal Name As String) As ISAFField
    End Interface

    Public Interface ISAFServer
        Function InitObject(ByVal Source As String, Optional ByVal Fields As String = "", Optional ByVal Filter As String = "",
                            Optional ByVal Order As String = "", Optional ByVal RSType As SAFRecordSetType = SAFRecordSetType.SAFOBJECT_NORMAL) As ISAFObject
        Function NewObject(ByVal TableName As String) As ISAFObject
        Function newISAFParams() As ISAFParams
        Function Translate(ByVal Key As String, Optional ByVal Language As SAFLanguageEnum = SAFLanguageEnum.enumLangDefault,
                           Optional ByVal DefaultLanguage As SAFLanguageEnum = SAFLanguageEnum.enumLangDefault) As String
        ReadOnly Property TableInfos As ISAFParams
        ReadOnly Property Attributes(ByVal Attr As SAFServerAttributeEnum) As Object
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFServer
        ReadOnly Property UserID As Integer
        ReadOnly Property DBType As DBTypeEnum
        Property Attributes(ByVal Attr As ISAFConnectAttributeEnum) As Object
        Sub ExecuteSQL(ByVal SQL As String, Optional ByVal Options As SQLExecuteEnum = SQLExecuteEnum.SQLEXEC_DEFAULT)
        Function GetOption(ByVal Scope As Integer, ByVal Category As String, ByVal Name As String,
                           Optional ByVal DefaultValue As Object = Nothing, Optional ByVal Reload As Boolean = False) As Object
        Sub SetOption(ByVal Scope As Integer, ByVal Category As String, ByVal Name As String, ByVal Value As Object)
        Function GetUserOption(ByVal IDSAFUser As Integer, ByVal Category As String, ByVal Name As String,
                               Optional ByVal DefaultValue As Object = Nothing, Optional ByVal Reload As Boolean = False) As Object
        Function GetAudit(ByVal Scope As Integer, ByVal Category As String, ByVal ObjectName As String,
                          ByVal DefaultValue As Integer, ByVal Mask As Integer) As Integer
        Sub WriteLog(ByVal Action As LogActionEnum, ByVal ObjectName As String, ByVal ID As Integer, ByVal Text As String,
                     ByVal Code As String, ByVal Flags As Integer)
        Function Execute(ByVal Name As String, ByVal Params As ISAFParams) As Object
    End Interface

    Public Interface ISAFObject
        Default Property Field(ByVal Name As String) As Object
        ReadOnly Property Fields As ISAFFields
        ReadOnly Property SAFConnect As ISAFConnect
        ReadOnly Property SAFType As String
        Property Attributes(ByVal Attr As ISAFObjectAttributeEnum) As Object
        ReadOnly Property EOF As Boolean
        ReadOnly Property BOF As Boolean
        ReadOnly Property Count As Integer
        Property Bookmark As Object
        Property Order As String
        Sub NextRec()
        Sub PrevRec()
        Sub Update()
        Sub Requery()
        Function Find(ByVal Condition As String, Optional ByVal Direction As SAFFindDirectionEnum = SAFFindDirectionEnum.enumFindFirst) As Boolean
        Function Execute(ByVal Name As String, ByVal Params As ISAFParams, Optional ByVal Flags As Integer = 0) As Object
    End Interface

    ''' <summary>
    ''' Parameters: a tree of nodes, keys without regard to case. Item("") is the node's own value;
    ''' Item(key) is the child node, made empty on first read.
    ''' </summary>
    Public Class SAFParams
        Implements ISAFParams

        Private mValue As Object
        Private ReadOnly mChildren As New Dictionary(Of String, SAFParams)(StringComparer.OrdinalIgnoreCase)

        Private Function Child(ByVal Key As String) As SAFParams
            If Not mChildren.ContainsKey(Key) Then mChildren(Key) = New SAFParams
            Return mChildren(Key)
        End Function

        Public Property Item(ByVal Key As String) As Object Implements ISAFParams.Item
            Get
                If Key = "" Then Return mValue
                Return Child(Key)
            End Get
            Set(ByVal Value As Object)
                let_Item(Key, Value)
            End Set
        End Property

        Public Sub let_Item(ByVal Key As String, ByVal Value As Object) Implements ISAFParams.let_Item
            If Key = "" Then mValue = Value Else Child(Key).mValue = Value
        End Sub

        Public Function Exists(ByVal Key As String) As Boolean Implements ISAFParams.Exists
            Return mChildren.ContainsKey(Key)
        End Function

        Public ReadOnly Property Count As Integer Implements ISAFParams.Count
            Get
                Return mChildren.Count
            End Get
        End Property

        Public Property ParamsValue(ByVal Key As String) As Object Implements ISAFParams.ParamsValue
            Get
                Return Child(Key).mValue
            End Get
            Set(ByVal Value As Object)
                Child(Key).mValue = Value
            End Set
        End Property

        Public Function ParamsObject(ByVal Key As String) As ISAFParams Implements ISAFParams.ParamsObject
            Return Child(Key)
        End Function

    End Class

    ''' <summary>
    ''' The server's user interface on the console: messages go to standard output, and a Yes/No
    ''' question is answered by a line of standard input (y or yes is Yes).
    ''' </summary>
    Public Class SAFConsoleCallback
        Implements ISAFCallback

        Public Function MsgBox(ByVal ID As Integer, ByVal Text As String, Optional ByVal Style As SAFMsgBoxStyle = SAFMsgBoxStyle.sbsOKOnly) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
            If Style <> SAFMsgBoxStyle.sbsYesNo Then
                Console.WriteLine(Text)
                Return SAFMsgBoxResult.sbrOK
            End If
            Console.Write(Text & " [y/n] ")
            Dim answer As String = Trim(Console.ReadLine())
            If answer = "y" Or answer = "yes" Then Return SAFMsgBoxResult.sbrYes
            Return SAFMsgBoxResult.sbrNo
        End Function

        Public Sub Notify(ByVal ID As Integer, ByVal Kind As enuSAFNotifies, Optional ByVal Text As String = "", Optional ByVal Value As Integer = 0) Implements ISAFCallback.Notify
            Console.WriteLine("Notify " & Kind.ToString() & If(Text = "", "", " " & Text) & If(Value = 0, "", " " & Value))
        End Sub

    End Class

    ''' <summary>
    ''' The server over an SQLite database. Its SQL is the module's SQL Server dialect, rewritten
    ''' where SQLite lacks it (see Rewrite).
    ''' </summary>
    Public Class SAFServer
        Implements ISAFServer

        Friend ReadOnly Connection As SqliteConnection
        Friend LastConnect As ISAFConnect
        Private ReadOnly mTableInfos As New SAFParams

        Public Sub New(ByVal Database As String)
            Connection = New SqliteConnection(If(Database.Contains("="), Database, "Data Source=" & Database))
            Connection.Open()
            Connection.CreateFunction(Of Object, Object)("Year", Function(d) If(d Is Nothing OrElse IsDBNull(d), Nothing, CObj(CInt(Left(CStr(d), 4)))))
            If TableNames().Count = 0 Then
                Using reader As New IO.StreamReader(GetType(SAFServer).Assembly.GetManifestResourceStream("schema.sql")), cmd = Connection.CreateCommand()
                    cmd.CommandText = reader.ReadToEnd()
                    cmd.ExecuteNonQuery()
                End Using
            End If
        End Sub

        Friend Function TableNames() As List(Of String)
            Dim names As New List(Of String)
            Using reader = Run("SELECT name FROM sqlite_master WHERE type='table'").ExecuteReader()
                While reader.Read()
                    names.Add(reader.GetString(0))
                End While
            End Using
            Return names
        End Function

        ''' <summary>A command of the rewritten SQL, with the values as parameters @p0, @p1, ...</summary>
        Friend Function Run(ByVal SQL As String, ParamArray Values() As Object) As SqliteCommand
            Dim cmd As SqliteCommand = Connection.CreateCommand()
            cmd.CommandText = Rewrite(SQL)
            For i As Integer = 0 To Values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, ToDb(Values(i)))
            Next
            Return cmd
        End Function

        Friend Shared Function ToDb(ByVal Value As Object) As Object
            If Value Is Nothing Then Return DBNull.Value
            If TypeOf Value Is Date Then Return CDate(Value).ToString("yyyy\-MM\-dd\THH\:mm\:ss")
            If TypeOf Value Is Boolean Then Return If(CBool(Value), 1, 0)
            Return Value
        End Function

        ''' <summary>SQL NULL as Nothing, dates in SQLDate's form as Date, small integers as Integer.</summary>
        Friend Shared Function FromDb(ByVal Value As Object) As Object
            If IsDBNull(Value) Then Return Nothing
            If TypeOf Value Is Long AndAlso CLng(Value) >= Integer.MinValue AndAlso CLng(Value) <= Integer.MaxValue Then Return CInt(Value)
            If TypeOf Value Is String AndAlso Regex.IsMatch(CStr(Value), "^\d{4}-\d\d-\d\dT\d\d:\d\d:\d\d$") Then
                Return Date.ParseExact(CStr(Value), "yyyy-MM-dd\THH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            End If
            Return Value
        End Function

        ''' <summary>
        ''' Rewrites what SQLite lacks of SQL Server's dialect, and nothing else.
        ''' </summary>
        Public Shared Function Rewrite(ByVal SQL As String) As String
            Const O As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            SQL = Regex.Replace(SQL, "\bIsNull\s*\(", "ifnull(", O)
            SQL = Regex.Replace(SQL, "(?<![\w'])N'", "'", O)
            SQL = Regex.Replace(SQL, "\s+with\s*\(\s*nolock\s*\)\s*", " ", O)
            Dim m As Match = Regex.Match(SQL, "\bSELECT\s+TOP\s+(\d+)\s+", O)
            While m.Success
                Dim depth As Integer = 0, inQuote As Boolean = False, i As Integer = m.Index + m.Length
                While i < SQL.Length
                    Dim c As Char = SQL(i)
                    If c = "'"c Then
                        inQuote = Not inQuote
                    ElseIf Not inQuote AndAlso c = "("c Then
                        depth += 1
                    ElseIf Not inQuote AndAlso c = ")"c Then
                        If depth = 0 Then Exit While
                        depth -= 1
                    End If
                    i += 1
                End While
                SQL = SQL.Substring(0, m.Index) & "SELECT " & SQL.Substring(m.Index + m.Length, i - m.Index - m.Length) &
                      " LIMIT " & m.Groups(1).Value & SQL.Substring(i)
                m = Regex.Match(SQL, "\bSELECT\s+TOP\s+(\d+)\s+", O)
            End While
            m = Regex.Match(SQL, "^\s*SELECT\s+(.*?)\s+INTO\s+(\w+)\s+FROM\s+(.*)$", O)
            If m.Success Then SQL = "CREATE TABLE " & m.Groups(2).Value & " AS SELECT " & m.Groups(1).Value & " FROM " & m.Groups(3).Value
            m = Regex.Match(SQL, "^\s*IF\s+OBJECT_ID\s*\(\s*'(\w+)'\s*,\s*'U'\s*\)\s*IS\s+NOT\s+NULL\s+DROP\s+TABLE\s+\w+\s*$", O)
            If m.Success Then SQL = "DROP TABLE IF EXISTS " & m.Groups(1).Value
            m = Regex.Match(SQL, "^\s*UPDATE\s+(\w+)\s+SET\s+(.*?)\s+FROM\s+(\w+)\s+\1\b\s*" &
                            "(?:INNER\s+JOIN\s+(\w+)\s+(\w+)\s+ON\s+(.*?)|,\s*(\w+)\s+(\w+))?\s*(?:\bWHERE\s+(.*))?$", O)
            If m.Success Then
                Dim a As String = m.Groups(1).Value
                Dim join As String = m.Groups(4).Value & m.Groups(7).Value
                Dim cond As New List(Of String)
                If m.Groups(6).Success Then cond.Add("(" & m.Groups(6).Value & ")")
                If m.Groups(9).Success Then cond.Add(m.Groups(9).Value)
                SQL = "UPDATE " & m.Groups(3).Value & " AS " & a & " SET " & m.Groups(2).Value &
                      If(join = "", "", " FROM " & join & " AS " & m.Groups(5).Value & m.Groups(8).Value) &
                      If(cond.Count = 0, "", " WHERE " & String.Join(" AND ", cond))
            End If
            Return SQL
        End Function

        Public Function InitObject(ByVal Source As String, Optional ByVal Fields As String = "", Optional ByVal Filter As String = "",
                                   Optional ByVal Order As String = "", Optional ByVal RSType As SAFRecordSetType = SAFRecordSetType.SAFOBJECT_NORMAL) As ISAFObject Implements ISAFServer.InitObject
            Dim obj As SAFObject
            If Trim(Source) = "" Then Return Nothing
            If Regex.IsMatch(Source, "^\s*SELECT\b", RegexOptions.IgnoreCase) Then
                obj = New SAFObject(Me, "", Source, "", False)
            Else
                obj = New SAFObject(Me, Trim(Source), Filter, Order, False)
            End If
            Try
                obj.Requery()
            Catch ex As SqliteException
                Return Nothing
            End Try
            Return obj
        End Function

        Public Function NewObject(ByVal TableName As String) As ISAFObject Implements ISAFServer.NewObject
            Dim obj As New SAFObject(Me, TableName, "0=1", "", True)
            obj.Requery()
            Return obj
        End Function

        Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
            Return New SAFParams
        End Function

        Public Function Translate(ByVal Key As String, Optional ByVal Language As SAFLanguageEnum = SAFLanguageEnum.enumLangDefault,
                                  Optional ByVal DefaultLanguage As SAFLanguageEnum = SAFLanguageEnum.enumLangDefault) As String Implements ISAFServer.Translate
            Return Key
        End Function

        ''' <summary>One node per table; the hosts sets its flags (isDocument, SecCategory, ...).</summary>
        Public ReadOnly Property TableInfos As ISAFParams Implements ISAFServer.TableInfos
            Get
                For Each name As String In TableNames()
                    mTableInfos.ParamsObject(name)
                Next
                Return mTableInfos
            End Get
        End Property

        Public ReadOnly Property Attributes(ByVal Attr As SAFServerAttributeEnum) As Object Implements ISAFServer.Attributes
            Get
                Return Attr = SAFServerAttributeEnum.SRVATTR_ISSQL
            End Get
        End Property

    End Class

    ''' <summary>A user's connection to the server.</summary>
    Public Class SAFConnect
        Implements ISAFConnect

        Private ReadOnly mServer As SAFServer
        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)

        Public Property DBType As DBTypeEnum = DBTypeEnum.MSSQL Implements ISAFConnect.DBType
        Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID

        Public Sub New(ByVal Server As SAFServer, ByVal UserID As Integer)
            mServer = Server
            Parent = Server
            Me.UserID = UserID
            Server.LastConnect = Me
        End Sub

        ''' <summary>A store that the host fills; 8 is the user's language.</summary>
        Public Property Attributes(ByVal Attr As ISAFConnectAttributeEnum) As Object Implements ISAFConnect.Attributes
            Get
                Dim value As Object = Nothing
                mAttributes.TryGetValue(Attr, value)
                Return value
            End Get
            Set(ByVal Value As Object)
                mAttributes(Attr) = Value
            End Set
        End Property

        Public Sub ExecuteSQL(ByVal SQL As String, Optional ByVal Options As SQLExecuteEnum = SQLExecuteEnum.SQLEXEC_DEFAULT) Implements ISAFConnect.ExecuteSQL
            mServer.Run(SQL).ExecuteNonQuery()
        End Sub

        Private Function Scalar(ByVal DefaultValue As Object, ByVal SQL As String, ParamArray Values() As Object) As Object
            Dim value As Object = mServer.Run(SQL, Values).ExecuteScalar()
            If value Is Nothing Then Return DefaultValue
            Return SAFServer.FromDb(value)
        End Function

        Public Function GetOption(ByVal Scope As Integer, ByVal Category As String, ByVal Name As String,
                                  Optional ByVal DefaultValue As Object = Nothing, Optional ByVal Reload As Boolean = False) As Object Implements ISAFConnect.GetOption
            Return Scalar(DefaultValue, "SELECT OptValue FROM SAFOption WHERE Category=@p0 AND Name=@p1", Category, Name)
        End Function

        Public Sub SetOption(ByVal Scope As Integer, ByVal Category As String, ByVal Name As String, ByVal Value As Object) Implements ISAFConnect.SetOption
            mServer.Run("DELETE FROM SAFOption WHERE Category=@p0 AND Name=@p1", Category, Name).ExecuteNonQuery()
            mServer.Run("INSERT INTO SAFOption (Category, Name, OptValue) VALUES (@p0, @p1, @p2)", Category, Name, Value).ExecuteNonQuery()
        End Sub

        Public Function GetUserOption(ByVal IDSAFUser As Integer, ByVal Category As String, ByVal Name As String,
                                      Optional ByVal DefaultValue As Object = Nothing, Optional ByVal Reload As Boolean = False) As Object Implements ISAFConnect.GetUserOption
            Return Scalar(DefaultValue, "SELECT OptValue FROM SAFUserOption WHERE IDSAFUser=@p0 AND Category=@p1 AND Name=@p2", IDSAFUser, Category, Name)
        End Function

        Public Function GetAudit(ByVal Scope As Integer, ByVal Category As String, ByVal ObjectName As String,
                                 ByVal DefaultValue As Integer, ByVal Mask As Integer) As Integer Implements ISAFConnect.GetAudit
            Dim flags As Object = Scalar(Nothing, "SELECT Flags FROM SAFAudit WHERE Category=@p0 AND ObjectName=@p1", Category, ObjectName)
            If flags Is Nothing Then Return DefaultValue
            Return CInt(flags) And Mask
        End Function

        Public Sub WriteLog(ByVal Action As LogActionEnum, ByVal ObjectName As String, ByVal ID As Integer, ByVal Text As String,
                            ByVal Code As String, ByVal Flags As Integer) Implements ISAFConnect.WriteLog
            mServer.Run("INSERT INTO SAFLog (Action, ObjectName, ObjectID, Text, Code, Flags) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                        CInt(Action), ObjectName, ID, Text, Code, Flags).ExecuteNonQuery()
        End Sub

        ''' <summary>"BalanceMode" gives "": current balances are a table here. Other names do nothing.</summary>
        Public Function Execute(ByVal Name As String, ByVal Params As ISAFParams) As Object Implements ISAFConnect.Execute
            If Name = "BalanceMode" Then Return ""
            Return Nothing
        End Function

    End Class

    Public Class SAFField
        Implements ISAFField

        Public Sub New(ByVal Name As String, ByVal FType As Integer)
            Me.Name = Name
            Me.FType = FType
        End Sub

        Public ReadOnly Property Name As String Implements ISAFField.Name

        ''' <summary>1000 for a link to another table's record, else 0.</summary>
        Public ReadOnly Property FType As Integer Implements ISAFField.FType

    End Class

    Public Class SAFFields
        Implements ISAFFields

        Private ReadOnly mList As New List(Of ISAFField)

        Friend Sub Add(ByVal F As ISAFField)
            mList.Add(F)
        End Sub

        Public Function Exists(ByVal Name As String) As Boolean Implements ISAFFields.Exists
            Return Item(Name) IsNot Nothing
        End Function

        Public Function Item(ByVal Name As String) As ISAFField Implements ISAFFields.Item
            Return mList.Find(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator()
        End Function

    End Class

    ''' <summary>
    ''' A recordset: its rows are read when it is opened, positioned on the first.
    ''' </summary>
    Public Class SAFObject
        Implements ISAFObject

        Private ReadOnly mServer As SAFServer
        Private ReadOnly mConnect As ISAFConnect
        Private ReadOnly mTable As String
        Private ReadOnly mSource As String
        Private mOrder As String
        Private ReadOnly mIsNew As Boolean
        Private ReadOnly mColumns As New List(Of String)
        Private ReadOnly mRows As New List(Of Object())
        Private ReadOnly mChanged As New HashSet(Of Integer)
        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)
        Private mPos As Integer

        ''' <summary>A table's object when Table is set (Source is then its filter), else a query's.</summary>
        Friend Sub New(ByVal Server As SAFServer, ByVal Table As String, ByVal Source As String, ByVal Order As String, ByVal IsNew As Boolean)
            mServer = Server
            mConnect = Server.LastConnect
            mTable = Table
            mSource = Source
            mOrder = Order
            mIsNew = IsNew
        End Sub

        Private Function SQL() As String
            If mTable = "" Then Return If(mOrder = "", mSource, "SELECT * FROM (" & mSource & ") ORDER BY " & mOrder)
            Return "SELECT * FROM " & mTable & If(mSource = "", "", " WHERE " & mSource) & If(mOrder = "", "", " ORDER BY " & mOrder)
        End Function

        Public Sub Requery() Implements ISAFObject.Requery
            mColumns.Clear()
            mRows.Clear()
            mChanged.Clear()
            Using reader = mServer.Run(SQL()).ExecuteReader()
                For i As Integer = 0 To reader.FieldCount - 1
                    mColumns.Add(reader.GetName(i))
                Next
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    For i As Integer = 0 To reader.FieldCount - 1
                        row(i) = SAFServer.FromDb(reader.GetValue(i))
                    Next
                    mRows.Add(row)
                End While
            End Using
            mPos = 0
        End Sub

        Private Function Column(ByVal Name As String) As Integer
            Dim i As Integer = mColumns.FindIndex(Function(c) String.Equals(c, Name, StringComparison.OrdinalIgnoreCase))
            If i < 0 Then Throw New ArgumentException("Unknown field " & Name)
            Return i
        End Function

        Private Function Row() As Object()
            If EOF OrElse BOF Then Throw New InvalidOperationException("No current record")
            Return mRows(mPos)
        End Function

        ''' <summary>"Link.Col" reads Col of the Link record whose ID is this row's IDLink.</summary>
        Default Public Property Field(ByVal Name As String) As Object Implements ISAFObject.Field
            Get
                Dim dot As Integer = InStrRev(Name, ".")
                If dot > 0 Then
                    Dim link As String = Left(Name, dot - 1)
                    Using reader = mServer.Run("SELECT " & Mid(Name, dot + 1) & " FROM " & link & " WHERE ID=@p0", Field("ID" & link)).ExecuteReader()
                        If Not reader.Read() Then Return Nothing
                        Return SAFServer.FromDb(reader.GetValue(0))
                    End Using
                End If
                Return Row()(Column(Name))
            End Get
            Set(ByVal Value As Object)
                Dim i As Integer = Column(Name)
                Row()(i) = Value
                mChanged.Add(i)
            End Set
        End Property

        ''' <summary>The columns, and for a table one field of FType 1000 for each IDLink column where table Link exists.</summary>
        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Dim result As New SAFFields
                For Each c As String In mColumns
                    result.Add(New SAFField(c, 0))
                Next
                If mTable <> "" Then
                    Dim tables As List(Of String) = mServer.TableNames()
                    For Each c As String In mColumns
                        If Len(c) > 2 AndAlso Left(c, 2) = "ID" AndAlso tables.Exists(Function(t) t = Mid(c, 3)) Then result.Add(New SAFField(Mid(c, 3), 1000))
                    Next
                End If
                Return result
            End Get
        End Property

        Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return mConnect
            End Get
        End Property

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return mTable
            End Get
        End Property

        ''' <summary>
        ''' The table's name for enumObjectName, saAttrObjType and SAFIndexTable. Setting enumID
        ''' moves every reference to the current record to the new ID.
        ''' </summary>
        Public Property Attributes(ByVal Attr As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                Select Case Attr
                    Case ISAFObjectAttributeEnum.enumObjectName, ISAFObjectAttributeEnum.saAttrObjType, Mellaria.SAF.ServObjHistory.SAFIndexTable
                        Return mTable
                    Case Mellaria.SAF.ServObjHistory.SAFNew
                        Return mIsNew
                    Case ISAFObjectAttributeEnum.enumErrDescription
                        If Not mAttributes.ContainsKey(Attr) Then Return ""
                End Select
                Dim value As Object = Nothing
                mAttributes.TryGetValue(Attr, value)
                Return value
            End Get
            Set(ByVal Value As Object)
                If Attr = ISAFObjectAttributeEnum.enumID Then
                    mAttributes(ISAFObjectAttributeEnum.enumErrDescription) = MoveReferences(Field("ID"), Value)
                Else
                    mAttributes(Attr) = Value
                End If
            End Set
        End Property

        Private Function MoveReferences(ByVal OldID As Object, ByVal NewID As Object) As String
            Try
                For Each t As String In mServer.TableNames()
                    Using reader = mServer.Run("SELECT name FROM pragma_table_info(@p0) WHERE name = @p1 COLLATE NOCASE", t, "ID" & mTable).ExecuteReader()
                        If reader.Read() Then mServer.Run("UPDATE " & t & " SET " & reader.GetString(0) & "=@p0 WHERE " & reader.GetString(0) & "=@p1", NewID, OldID).ExecuteNonQuery()
                    End Using
                Next
                Return ""
            Catch ex As SqliteException
                Return ex.Message
            End Try
        End Function

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mPos >= mRows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                Return mPos < 0 OrElse mRows.Count = 0
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mRows.Count
            End Get
        End Property

        ''' <summary>Names the current row by its ID, and finds it again after Requery or a new Order.</summary>
        Public Property Bookmark As Object Implements ISAFObject.Bookmark
            Get
                Return Field("ID")
            End Get
            Set(ByVal Value As Object)
                Dim i As Integer = Column("ID")
                mPos = mRows.FindIndex(Function(r) Object.Equals(r(i), Value))
                If mPos < 0 Then mPos = mRows.Count
            End Set
        End Property

        ''' <summary>Setting it reads the rows again in that order.</summary>
        Public Property Order As String Implements ISAFObject.Order
            Get
                Return mOrder
            End Get
            Set(ByVal Value As String)
                mOrder = Value
                Requery()
            End Set
        End Property

        Public Sub NextRec() Implements ISAFObject.NextRec
            If mPos < mRows.Count Then mPos += 1
        End Sub

        Public Sub PrevRec() Implements ISAFObject.PrevRec
            If mPos >= 0 Then mPos -= 1
        End Sub

        ''' <summary>Writes the changed values of the current row back by its ID.</summary>
        Public Sub Update() Implements ISAFObject.Update
            If mChanged.Count = 0 Then Return
            Dim sets As New List(Of String)
            Dim values As New List(Of Object)
            For Each i As Integer In mChanged
                sets.Add(mColumns(i) & "=@p" & values.Count)
                values.Add(Row()(i))
            Next
            values.Add(Field("ID"))
            mServer.Run("UPDATE " & mTable & " SET " & String.Join(", ", sets) & " WHERE ID=@p" & (values.Count - 1), values.ToArray()).ExecuteNonQuery()
            mChanged.Clear()
        End Sub

        ''' <summary>Moves to the first row that meets the SQL condition.</summary>
        Public Function Find(ByVal Condition As String, Optional ByVal Direction As SAFFindDirectionEnum = SAFFindDirectionEnum.enumFindFirst) As Boolean Implements ISAFObject.Find
            Dim ids As New List(Of Object)
            Using reader = mServer.Run("SELECT ID FROM (" & SQL() & ") WHERE " & Condition).ExecuteReader()
                While reader.Read()
                    ids.Add(SAFServer.FromDb(reader.GetValue(0)))
                End While
            End Using
            Dim i As Integer = Column("ID")
            mPos = mRows.FindIndex(Function(r) ids.Contains(r(i)))
            If mPos >= 0 Then Return True
            mPos = mRows.Count
            Return False
        End Function

        ''' <summary>
        ''' "GetBalance" of VBalanceBank or VBalanceCash, "ParseFields" and "LinkedTableName"; other
        ''' names (FillIndexInfo, ComputeBalance, CountCost) do nothing.
        ''' </summary>
        Public Function Execute(ByVal Name As String, ByVal Params As ISAFParams, Optional ByVal Flags As Integer = 0) As Object Implements ISAFObject.Execute
            Select Case Name
                Case "GetBalance"
                    Dim key As String = If(mTable = "VBalanceBank", "IDGRBankAccount", "IDVRCashDesk")
                    Params.ParamsValue("Balance") = mServer.Run("SELECT ifnull(Sum(DebitFlow - CreditFlow), 0) FROM " & mTable & " WHERE " & key & "=@p0 AND DocDate<@p1",
                                                                Params.ParamsValue(key), CDate(Params.ParamsValue("Date")).Date.AddDays(1)).ExecuteScalar()
                    Return True
                Case "ParseFields"
                    Dim m As Match = Regex.Match(CStr(Params.ParamsValue("SelectQuery")), "^<<<(\d+)>>>(.*)$", RegexOptions.Singleline)
                    Params.ParamsValue("From") = mTable & " A" & m.Groups(1).Value
                    Return m.Groups(2).Value
                Case "LinkedTableName"
                    Dim parts() As String = Split(CStr(Params.ParamsValue("Field")), ".")
                    Return parts(UBound(parts) - 1)
            End Select
            Return Nothing
        End Function

    End Class

End Namespace
