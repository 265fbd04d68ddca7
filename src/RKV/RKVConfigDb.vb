Imports Mono.Data.Sqlite
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace RKV
''' <summary>
''' Access to the configuration database and to the side databases of xref drawings. The
''' configuration database is the file RKVConfig_MdbFullFileName names, opened as an SQLite
''' database (its schema is RKVConfig.sql beside the plug-in). It holds the configuration tables
''' and the data tables the SQL of RKVAddFunc and RKVGeomLib reads and writes.
''' </summary>
Public Class RKVConfigDb

    ''' <summary>
    ''' One xref drawing as loaded for one insert: the side database read from the file, the open
    ''' transaction on it and the insert's transform from xref to host coordinates.
    ''' </summary>
    Public Class XrefConnection
        Public Sub New(trAct As Transaction, matrix As Matrix3d, database As Teigha.DatabaseServices.Database)
            Me.TrAct = trAct
            Me.Matrix = matrix
            Me.Database = database
        End Sub

        ''' <summary>The open transaction on the side database.</summary>
        Public ReadOnly Property TrAct As Transaction

        ''' <summary>Transform from xref coordinates to host coordinates.</summary>
        Public ReadOnly Property Matrix As Matrix3d

        ''' <summary>The side database read from the xref file.</summary>
        Public ReadOnly Property Database As Teigha.DatabaseServices.Database
    End Class

    ''' <summary>
    ''' The xref connections of the current run, keyed by path and insert handle. Setting Nothing
    ''' resets the list; AddToXrefDbs creates it again on first use.
    ''' </summary>
    Public Shared Property XrefDbs As Dictionary(Of String, XrefConnection)

    ''' <summary>
    ''' Path of the configuration database: the user setting RKVConfig_MdbFullFileName, or, when
    ''' that is empty, RKVConfig.mdb in the plug-in's folder. Never Nothing.
    ''' </summary>
    Public Shared ReadOnly Property RKVConfig_MdbFullFileName As String
        Get
            Dim fileName As String = My.Settings.RKVConfig_MdbFullFileName
            If String.IsNullOrEmpty(fileName) Then
                fileName = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "RKVConfig.mdb")
            End If
            Return fileName
        End Get
    End Property

    '============================================================================================================
    ' Configuration
    '============================================================================================================

    ''' <summary>
    ''' The add functions of the given function type (column FUNC_TYPE), in table order. Empty
    ''' when the table cannot be read.
    ''' </summary>
    Public Shared Function getAddFuncItems(funcType As Integer) As List(Of RKVBase.RKVAddFuncItem)
        Dim items As New List(Of RKVBase.RKVAddFuncItem)
        Dim dt As DataTable = RunQueryParams("SELECT * FROM T_RKV_ADDFUNC WHERE FUNC_TYPE=? ORDER BY ID", True,
                                             New System.Data.Common.DbParameter() {GetNewParameter("FUNC_TYPE", funcType)})
        If dt Is Nothing Then Return items
        For Each row As DataRow In dt.Rows
            Dim item As New RKVBase.RKVAddFuncItem()
            item.FuncID = CInt(row("FUNC_ID"))
            item.FuncBez = row("FUNC_BEZ").ToString
            item.FuncInternal = row("FUNC_INTERNAL").ToString
            item.ConfigID = CInt(row("CONFIG_ID"))
            item.GewerkBaseID = CInt(row("GEWERK_BASE_ID"))
            item.GewerkDestID = CInt(row("GEWERK_DEST_ID"))
            item.FuncReplaceAtt = row("FUNC_REPLACE_ATT").ToString
            item.Destinationblock = row("DESTINATION_BLOCK").ToString
            item.Destinationlayer = row("DESTINATION_LAYER").ToString
            items.Add(item)
        Next
        Return items
    End Function

    ''' <summary>
    ''' The trades (Gewerke) of one configuration, in table order. Empty when the table cannot be
    ''' read.
    ''' </summary>
    Public Shared Function getGewerkItems(ConfigID As Integer) As List(Of RKVBase.RKVGewerkItem)
        Dim items As New List(Of RKVBase.RKVGewerkItem)
        Dim dt As DataTable = RunQueryParams("SELECT * FROM T_RKV_GEWERK WHERE CONFIG_ID=? ORDER BY ID", True,
                                             New System.Data.Common.DbParameter() {GetNewParameter("CONFIG_ID", ConfigID)})
        If dt Is Nothing Then Return items
        For Each row As DataRow In dt.Rows
            Dim item As New RKVBase.RKVGewerkItem()
            item.CfgID = CInt(row("CONFIG_ID"))
            item.GewerkID = CInt(row("GEWERK_ID"))
            item.GewerkUntergruppe = row("GEWERK_UNTERGRUPPE").ToString
            item.GewerkType = CInt(row("GEWERK_TYPE"))
            item.GewerkTypeIsRoom = CInt(row("GEWERK_TYPE_IS_ROOM")) <> 0
            item.CheckGeometryType = CInt(row("CHECK_GEOMETRY_TYPE")) <> 0
            item.RKVResultLayerName = row("RESULT_LAYER").ToString
            item.ImportGeomLayerNames = row("IMPORT_GEOM_LAYERS").ToString
            item.ImportLabelLayerNames = row("IMPORT_LABEL_LAYERS").ToString
            item.ImportIDVar = row("IMPORT_ID_VAR").ToString
            item.GeomType = CInt(row("GEOM_TYPE"))
            item.GeomObjectName = row("GEOM_OBJECT_NAME").ToString
            item.LabelObjectName = row("LABEL_OBJECT_NAME").ToString
            item.IDVar = row("ID_VAR").ToString
            item.IDVar_HID = row("ID_VAR_HID").ToString
            item.ErrHyperlink = row("ERR_HYPERLINK").ToString
            items.Add(item)
        Next
        Return items
    End Function

    ''' <summary>
    ''' The attribute name translations: key is the original tag in upper case, value the
    ''' translated name. The first row of a tag wins. Empty when the table cannot be read.
    ''' </summary>
    Public Shared Function getAttTranslateStrings() As Microsoft.VisualBasic.Collection
        Dim coll As New Microsoft.VisualBasic.Collection
        Dim dt As DataTable = RunQuery("SELECT ATT_NAME, ATT_NAME_TRANSLATED FROM T_RKV_ATT_TRANSLATE ORDER BY ID", True)
        If dt Is Nothing Then Return coll
        For Each row As DataRow In dt.Rows
            Dim key As String = row("ATT_NAME").ToString.ToUpper
            If key <> "" AndAlso Not coll.Contains(key) Then
                coll.Add(row("ATT_NAME_TRANSLATED").ToString, key)
            End If
        Next
        Return coll
    End Function

    ''' <summary>
    ''' The RKV ID for a label whose ID is looked up in the database: the value of the attribute
    ''' idVar is taken from the attribute string ("NAME:value\n" entries) and looked up as
    ''' IFLOT_TPLNR in T_OEBBDW_RKVMAP. Without exactly one non-empty RKV_ID the result is
    ''' defaultValue. cfgID does not take part in the lookup.
    ''' </summary>
    Public Shared Function GetRkvIdFromDB(idVar As String, attString As String, cfgID As Integer, defaultValue As String) As String
        Dim attValue As String = Nothing
        For Each entry As String In attString.Split(New String() {"\n", vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim pos As Integer = entry.IndexOf(":"c)
            If pos > 0 AndAlso String.Equals(entry.Substring(0, pos).Trim, idVar.Trim, StringComparison.OrdinalIgnoreCase) Then
                attValue = entry.Substring(pos + 1).Trim
                Exit For
            End If
        Next
        If String.IsNullOrEmpty(attValue) Then Return defaultValue
        Dim dt As DataTable = RunQueryParams("SELECT RKV_ID FROM T_OEBBDW_RKVMAP WHERE IFLOT_TPLNR=?", True,
                                             New System.Data.Common.DbParameter() {GetNewParameter("IFLOT_TPLNR", attValue)})
        If dt IsNot Nothing AndAlso dt.Rows.Count = 1 AndAlso dt.Rows(0)(0).ToString <> "" Then Return dt.Rows(0)(0).ToString
        Return defaultValue
    End Function

    '============================================================================================================
    ' SQL
    '============================================================================================================

    ''' <summary>
    ''' Runs a SELECT and returns its rows. Nothing on failure; with addMsg the failure is added to
    ''' the message list.
    ''' </summary>
    Public Shared Function RunQuery(sql As String, addMsg As Boolean) As DataTable
        Return RunQueryParams(sql, addMsg, Nothing)
    End Function

    ''' <summary>
    ''' Runs a statement without parameters. True when rows changed; False on failure, which with
    ''' addMsg is added to the message list.
    ''' </summary>
    Public Shared Function RunNonQuery(sql As String, addMsg As Boolean) As Boolean
        Return RunNonQueryParams(sql, addMsg, Nothing)
    End Function

    ''' <summary>
    ''' Runs a statement whose "?" placeholders are bound by position to params. True when rows
    ''' changed; False otherwise or on failure, which with addMsg is added to the message list.
    ''' </summary>
    Public Shared Function RunNonQueryParams(sql As String, addMsg As Boolean, params As System.Data.Common.DbParameter()) As Boolean
        Try
            Using conn As SqliteConnection = OpenConnection()
                Using cmd As SqliteCommand = CreateCommand(conn, sql, params)
                    Return cmd.ExecuteNonQuery() > 0
                End Using
            End Using
        Catch ex As Exception
            If addMsg Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Fehler beim Ausführen von SQL: " & sql, addmsg:="TORTERIO.RKV.RKVConfigDb.RunNonQueryParams", Exc:=ex)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The first column of the first row, or Nothing for no row, NULL or a failure (which is
    ''' added to the message list).
    ''' </summary>
    Public Shared Function RunSkalar(sql As String) As Object
        Try
            Using conn As SqliteConnection = OpenConnection()
                Using cmd As SqliteCommand = CreateCommand(conn, sql, Nothing)
                    Dim value As Object = cmd.ExecuteScalar()
                    If IsDBNull(value) Then Return Nothing
                    Return value
                End Using
            End Using
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Fehler beim Ausführen von SQL: " & sql, addmsg:="TORTERIO.RKV.RKVConfigDb.RunSkalar", Exc:=ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A parameter for a "?" placeholder; the name is for reading only, binding is by position.
    ''' Nothing becomes NULL.
    ''' </summary>
    Public Shared Function GetNewParameter(name As String, value As Object) As System.Data.Common.DbParameter
        Return New SqliteParameter(name, If(value, DBNull.Value))
    End Function

    Private Shared Function RunQueryParams(sql As String, addMsg As Boolean, params As System.Data.Common.DbParameter()) As DataTable
        Try
            Using conn As SqliteConnection = OpenConnection()
                Using cmd As SqliteCommand = CreateCommand(conn, sql, params)
                    Using adapter As New SqliteDataAdapter(cmd)
                        Dim dt As New DataTable
                        adapter.Fill(dt)
                        Return dt
                    End Using
                End Using
            End Using
        Catch ex As Exception
            If addMsg Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Fehler beim Lesen aus der Datenbank: " & sql, addmsg:="TORTERIO.RKV.RKVConfigDb.RunQuery", Exc:=ex)
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens the configuration database; a missing file is an error, not a new empty database.
    ''' </summary>
    Private Shared Function OpenConnection() As SqliteConnection
        Dim fileName As String = RKVConfig_MdbFullFileName
        ' SQLite opens the file itself, so MONO_IOMAP does not map backslashes here.
        If System.IO.Path.DirectorySeparatorChar = "/"c Then fileName = fileName.Replace("\", "/")
        Dim conn As New SqliteConnection("Data Source=" & fileName & ";Version=3;FailIfMissing=True")
        conn.Open()
        Return conn
    End Function

    ''' <summary>
    ''' The command for sql with %SCHEMA% removed (no schema prefix in SQLite) and params added in
    ''' order.
    ''' </summary>
    Private Shared Function CreateCommand(conn As SqliteConnection, sql As String, params As System.Data.Common.DbParameter()) As SqliteCommand
        Dim cmd As SqliteCommand = conn.CreateCommand()
        cmd.CommandText = sql.Replace("%SCHEMA%", "")
        If params IsNot Nothing Then
            For Each p As System.Data.Common.DbParameter In params
                cmd.Parameters.Add(p)
            Next
        End If
        Return cmd
    End Function

    '============================================================================================================
    ' Xref connections
    '============================================================================================================

    Private Shared Function XrefKey(xrefDwgName As String, xrefHandle As String) As String
        Return xrefDwgName & "|" & xrefHandle
    End Function

    ''' <summary>
    ''' Registers the xref drawing for one insert and returns its connection. The same (path,
    ''' handle) returns the connection registered before. A file already loaded for another insert
    ''' shares that insert's database and transaction, so each file is read and saved once.
    ''' Nothing when the file does not exist or cannot be read (the latter is reported).
    ''' </summary>
    Public Shared Function AddToXrefDbs(xrefPath As String, xrefHandle As String, blockTransform As Matrix3d) As XrefConnection
        If XrefDbs Is Nothing Then XrefDbs = New Dictionary(Of String, XrefConnection)(StringComparer.OrdinalIgnoreCase)
        Dim key As String = XrefKey(xrefPath, xrefHandle)
        If XrefDbs.ContainsKey(key) Then Return XrefDbs(key)
        If Not System.IO.File.Exists(xrefPath) Then Return Nothing
        Try
            Dim fullName As String = System.IO.Path.GetFullPath(xrefPath)
            For Each conn As XrefConnection In XrefDbs.Values
                If String.Equals(System.IO.Path.GetFullPath(conn.Database.Filename), fullName, StringComparison.OrdinalIgnoreCase) Then
                    Dim sharedConn As New XrefConnection(conn.TrAct, blockTransform, conn.Database)
                    XrefDbs.Add(key, sharedConn)
                    Return sharedConn
                End If
            Next
            Dim db As New Teigha.DatabaseServices.Database(False, True)
            db.ReadDwgFile(xrefPath, System.IO.FileShare.ReadWrite, True, "")
            Dim newConn As New XrefConnection(db.TransactionManager.StartTransaction(), blockTransform, db)
            XrefDbs.Add(key, newConn)
            Return newConn
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="XRef konnte nicht geladen werden: " & xrefPath, addmsg:="TORTERIO.RKV.RKVConfigDb.AddToXrefDbs", Exc:=ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>The connection registered for (path, handle); Nothing for an unknown or empty key.</summary>
    Public Shared Function GetXrefConnection(xrefDwgName As String, xrefHandle As String) As XrefConnection
        If XrefDbs Is Nothing Then Return Nothing
        Dim conn As XrefConnection = Nothing
        XrefDbs.TryGetValue(XrefKey(xrefDwgName, xrefHandle), conn)
        Return conn
    End Function

    ''' <summary>The side database of (path, handle), or Nothing.</summary>
    Public Shared Function GetXrefDb(xrefDwgName As String, xrefHandle As String) As Teigha.DatabaseServices.Database
        Dim conn As XrefConnection = GetXrefConnection(xrefDwgName, xrefHandle)
        Return If(conn Is Nothing, Nothing, conn.Database)
    End Function

    ''' <summary>The open transaction of (path, handle), or Nothing.</summary>
    Public Shared Function GetXrefTrAct(xrefDwgName As String, xrefHandle As String) As Transaction
        Dim conn As XrefConnection = GetXrefConnection(xrefDwgName, xrefHandle)
        Return If(conn Is Nothing, Nothing, conn.TrAct)
    End Function

    ''' <summary>The distinct connections by database (inserts of one file share it).</summary>
    Private Shared Function DistinctXrefConnections() As List(Of XrefConnection)
        Dim result As New List(Of XrefConnection)
        If XrefDbs Is Nothing Then Return result
        For Each conn As XrefConnection In XrefDbs.Values
            If Not result.Exists(Function(c) c.Database Is conn.Database) Then result.Add(conn)
        Next
        Return result
    End Function

    ''' <summary>Commits the transaction of every xref database.</summary>
    Public Shared Sub CommitAllXRefTa()
        For Each conn As XrefConnection In DistinctXrefConnections()
            If conn.TrAct IsNot Nothing Then conn.TrAct.Commit()
        Next
    End Sub

    ''' <summary>Saves every xref database to its file, in the version it was read in.</summary>
    Public Shared Sub SaveAllXRefs()
        For Each conn As XrefConnection In DistinctXrefConnections()
            conn.Database.SaveAs(conn.Database.Filename, conn.Database.OriginalFileVersion)
        Next
    End Sub

    ''' <summary>
    ''' Disposes every xref transaction (an uncommitted one is rolled back) and database, and
    ''' empties the list.
    ''' </summary>
    Public Shared Sub CloseAllXrefTrAct()
        For Each conn As XrefConnection In DistinctXrefConnections()
            If conn.TrAct IsNot Nothing Then conn.TrAct.Dispose()
            conn.Database.Dispose()
        Next
        XrefDbs = Nothing
    End Sub

End Class
End Namespace
