Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports Mono.Data.Sqlite
Imports System.Configuration

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A configuration database made from the shipped schema and a drawing, both in a temporary
''' folder; the drawing is open as the active document.
''' </summary>
Public Class Bench
    Implements IDisposable

    ''' <summary>
    ''' Unique per bench and deleted with everything in it by Dispose, so the database, the drawing
    ''' and any xref files a test writes here go with the bench.
    ''' </summary>
    Public ReadOnly Folder As String
    Public ReadOnly DwgFile As String
    ''' <summary>
    ''' Writable: tests point it at other drawings they open, and every drawing helper below works
    ''' on whatever document it holds at that moment. Dispose closes it only when it is not Nothing,
    ''' so code that closes the document itself has to clear it.
    ''' </summary>
    Public Doc As Document
    ''' <summary>
    ''' Handed to StartAddFunc and to the RKVGeomLib calls; tests change its properties before
    ''' making those calls.
    ''' </summary>
    Public Settings As New RKVSettings
    ''' <summary>The plug-in's user settings (My.Settings).</summary>
    Public Shared ReadOnly UserSettings As ApplicationSettingsBase = GetType(RKVConfigDb).Assembly.GetType("TORTERIO.My.MySettings").GetProperty("Default").GetValue(Nothing)

    ''' <summary>
    ''' Builds the database before the drawing: the schema goes into a fresh file, the file's path
    ''' is stored in the plug-in's user setting, and only then is an empty drawing saved and opened.
    ''' </summary>
    Public Sub New()
        ' The "N" format gives 32 hex digits with no hyphens, so each bench gets a folder name of
        ' its own.
        Folder = Path.Combine(Path.GetTempPath(), "rkv_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Folder)
        Dim dbFile = Path.Combine(Folder, "RKVConfig.mdb")
        ' The schema script is looked up in the folder the plug-in assembly was loaded from, so it
        ' has to be deployed beside it.
        Dim schema = Path.Combine(Path.GetDirectoryName(GetType(RKVConfigDb).Assembly.Location), "RKVConfig.sql")
        ' No values are passed, so the whole script goes through as one command text; SQLite
        ' creates the file when the connection first opens it.
        SqlOn(dbFile, File.ReadAllText(schema))
        UserSettings("RKVConfig_MdbFullFileName") = dbFile
        DwgFile = Path.Combine(Folder, "plan.dwg")
        ' A database with default tables and no document; it is saved in the current format and
        ' disposed before Open, so only the opened document holds the file.
        Using db As New Database(True, True)
            db.SaveAs(DwgFile, DwgVersion.Current)
        End Using
        Doc = Application.DocumentManager.Open(DwgFile)
    End Sub

    ''' <summary>Runs SQL with positional ? values on the configuration database.</summary>
    Public Sub Sql(text As String, ParamArray values() As Object)
        ' The path is read from RKVConfigDb.RKVConfig_MdbFullFileName, not from the file made in
        ' New, so statements go wherever that value points at call time.
        SqlOn(RKVConfigDb.RKVConfig_MdbFullFileName, text, values)
    End Sub

    ''' <summary>
    ''' Each call opens and closes its own connection, so every statement is committed on its own
    ''' and no connection stays open between calls.
    ''' </summary>
    Private Shared Sub SqlOn(dbFile As String, text As String, ParamArray values() As Object)
        Using con As New SqliteConnection("Data Source=" & dbFile)
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = text
                For Each v In values
                    ' Parameters are unnamed and added in argument order, so they bind to the ?
                    ' placeholders by position; AddFunc's seven values fill its seven ?s from left
                    ' to right.
                    cmd.Parameters.Add(New SqliteParameter With {.Value = v})
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Configures add function FUNC_ID 1 of configuration 1.</summary>
    Public Sub AddFunc(internal As String, Optional baseId As Integer = 0, Optional destId As Integer = 0,
                       Optional replaceAtt As String = "", Optional destBlock As String = "", Optional destLayer As String = "")
        ' FUNC_ID and CONFIG_ID are fixed at 1, the pair Run starts, so AddFunc has to be called
        ' before Run; internal is stored both as FUNC_BEZ and as FUNC_INTERNAL.
        Sql("INSERT INTO T_RKV_ADDFUNC (FUNC_ID, FUNC_BEZ, FUNC_INTERNAL, CONFIG_ID, GEWERK_BASE_ID, GEWERK_DEST_ID, FUNC_REPLACE_ATT, DESTINATION_BLOCK, DESTINATION_LAYER) VALUES (1, ?, ?, 1, ?, ?, ?, ?, ?)",
            internal, internal, baseId, destId, replaceAtt, destBlock, destLayer)
    End Sub

    ''' <summary>Configures a trade of configuration 1: geometry on geomLayers, labels on labelLayers.</summary>
    Public Sub Gewerk(id As Integer, geomType As Integer, geomLayers As String, labelLayers As String,
                      Optional labelObject As String = "BLOCK-ATTRIBUTNAME", Optional idVar As String = "RAUM_ID",
                      Optional gewerkType As Integer = 0, Optional isRoom As Boolean = False, Optional importIdVar As String = "")
        ' The result layer is derived from the id, so trade 1 writes to RKV_RESULT_1; isRoom is
        ' stored as 1 or 0.
        Sql("INSERT INTO T_RKV_GEWERK (CONFIG_ID, GEWERK_ID, GEWERK_TYPE, GEWERK_TYPE_IS_ROOM, RESULT_LAYER, IMPORT_GEOM_LAYERS, IMPORT_LABEL_LAYERS, IMPORT_ID_VAR, GEOM_TYPE, LABEL_OBJECT_NAME, ID_VAR) VALUES (1, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
            id, gewerkType, If(isRoom, 1, 0), "RKV_RESULT_" & id, geomLayers, labelLayers, importIdVar, geomType, labelObject, idVar)
    End Sub

    ''' <summary>
    ''' Runs add function 1 through StartAddFunc with the given lines as command-line answers;
    ''' returns what was written to the command line.
    ''' </summary>
    Public Function Run(Optional input As String = "") As String
        Return OnConsole(input, Sub() RKVAddFunc.StartAddFunc(1, Settings))
    End Function

    ''' <summary>Runs action with the given lines as command-line answers; returns what was written to the command line.</summary>
    Public Shared Function OnConsole(input As String, action As Action) As String
        ' Both console streams are swapped: each ReadLine inside the action takes the next
        ' vbLf-separated line of input, and once the input is used up ReadLine returns Nothing.
        Dim out As New StringWriter
        Dim oldOut = Console.Out, oldIn = Console.In
        Console.SetOut(out)
        Console.SetIn(New StringReader(input))
        ' Finally restores the previous streams even when the action throws; the exception then
        ' passes on and the captured text is not returned.
        Try
            action()
        Finally
            Console.SetOut(oldOut)
            Console.SetIn(oldIn)
        End Try
        Return out.ToString
    End Function

    ''' <summary>Draws a polyline through x,y pairs.</summary>
    Public Function Poly(layer As String, closed As Boolean, ParamArray xy() As Double) As ObjectId
        Dim pl As New Polyline
        ' Values are taken as x,y pairs, so xy needs an even length; (0,0, 4,0, 4,4, 0,4) gives
        ' four vertices, and Closed adds the edge back to the first one, making a 4 by 4 square.
        For i = 0 To xy.Length - 1 Step 2
            ' Inserting at NumberOfVertices appends the vertex; zero bulge and zero widths give
            ' straight, thin segments.
            pl.AddVertexAt(pl.NumberOfVertices, New Point2d(xy(i), xy(i + 1)), 0, 0, 0)
        Next
        pl.Closed = closed
        Return Append(pl, layer)
    End Function

    Public Function Text(layer As String, x As Double, y As Double, value As String) As ObjectId
        ' Placed at its insertion point with height 0.25; Append creates the layer when it does
        ' not exist yet.
        Return Append(New DBText With {.Position = New Point3d(x, y, 0), .TextString = value, .Height = 0.25}, layer)
    End Function

    ''' <summary>Inserts block name (defined on first use with the given tags) with tag=value pairs.</summary>
    Public Function Block(name As String, layer As String, x As Double, y As Double, ParamArray tagValues() As String) As ObjectId
        ' The definition is built only the first time a name is seen, with attribute definitions
        ' from that call's tags; later calls reuse it and still attach one attribute reference per
        ' tag they pass, whether or not the definition has that tag.
        Using tr = Doc.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(Doc.Database.BlockTableId, OpenMode.ForWrite)
            If Not bt.Has(name) Then
                Dim def As New BlockTableRecord With {.Name = name}
                bt.Add(def)
                tr.AddNewlyCreatedDBObject(def, True)
                For Each tv In tagValues
                    ' The tag is the text before the first "=", and the value is everything after
                    ' it, so "APNR=a=b" gives tag APNR and value a=b; with no "=" IndexOf returns
                    ' -1, and tag and value are both the whole string.
                    Dim ad As New AttributeDefinition With {.Tag = tv.Split("="c)(0), .Height = 0.25}
                    def.AppendEntity(ad)
                    tr.AddNewlyCreatedDBObject(ad, True)
                Next
            End If
            ' bt(name) also finds a definition added earlier in this same transaction.
            Dim br As New BlockReference(New Point3d(x, y, 0), bt(name))
            EnsureLayer(tr, layer)
            br.Layer = layer
            ModelSpace(tr).AppendEntity(br)
            tr.AddNewlyCreatedDBObject(br, True)
            For Each tv In tagValues
                Dim ar As New AttributeReference With {.Tag = tv.Split("="c)(0), .TextString = tv.Substring(tv.IndexOf("="c) + 1), .Position = br.Position, .Height = 0.25}
                br.AttributeCollection.AppendAttribute(ar)
                tr.AddNewlyCreatedDBObject(ar, True)
            Next
            ' The definition, the reference, its attributes and any new layer are committed
            ' together.
            tr.Commit()
            Return br.ObjectId
        End Using
    End Function

    ''' <summary>Inserts a drawing file (path relative to the drawing) as xref at x,y, rotated; one definition per file.</summary>
    Public Function AttachXref(file As String, x As Double, y As Double, Optional rotation As Double = 0) As ObjectId
        Using tr = Doc.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(Doc.Database.BlockTableId, OpenMode.ForWrite)
            ' The definition is named after the path exactly as given, so attaching the same file
            ' again reuses it.
            If Not bt.Has(file) Then
                Dim def As New BlockTableRecord With {.Name = file, .PathName = file}
                bt.Add(def)
                tr.AddNewlyCreatedDBObject(def, True)
            End If
            ' Rotation is in radians, as callers passing Math.PI / 2 for a quarter turn show.
            Dim br As New BlockReference(New Point3d(x, y, 0), bt(file)) With {.Rotation = rotation}
            ModelSpace(tr).AppendEntity(br)
            tr.AddNewlyCreatedDBObject(br, True)
            tr.Commit()
            Return br.ObjectId
        End Using
    End Function

    ''' <summary>The value of an attribute of a block reference ("" when missing).</summary>
    Public Function Att(blockId As ObjectId, tag As String) As String
        ' The transaction only reads and is never committed; the first attribute with a matching
        ' tag wins.
        Using tr = Doc.TransactionManager.StartTransaction()
            Dim br As BlockReference = tr.GetObject(blockId, OpenMode.ForRead)
            For Each id As ObjectId In br.AttributeCollection
                Dim ar As AttributeReference = tr.GetObject(id, OpenMode.ForRead)
                If ar.Tag = tag Then Return ar.TextString
            Next
        End Using
        ' Reached when no attribute has the tag, so "" stands both for a missing tag and for an
        ' empty value.
        Return ""
    End Function

    ''' <summary>The model-space entities on a layer.</summary>
    Public Function OnLayer(layer As String) As List(Of Entity)
        Dim res As New List(Of Entity)
        Using tr = Doc.TransactionManager.StartTransaction()
            For Each id As ObjectId In ModelSpace(tr)
                Dim ent As Entity = tr.GetObject(id, OpenMode.ForRead)
                ' Layer names are compared without regard to case, and erased entities are
                ' skipped.
                If Not ent.IsErased AndAlso String.Equals(ent.Layer, layer, StringComparison.OrdinalIgnoreCase) Then res.Add(ent)
            Next
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Creates the layer if needed, sets it and adds the entity in one transaction; Poly and Text
    ''' both go through here.
    ''' </summary>
    Private Function Append(ent As Entity, layer As String) As ObjectId
        Using tr = Doc.TransactionManager.StartTransaction()
            EnsureLayer(tr, layer)
            ent.Layer = layer
            ModelSpace(tr).AppendEntity(ent)
            tr.AddNewlyCreatedDBObject(ent, True)
            tr.Commit()
            Return ent.ObjectId
        End Using
    End Function

    Private Function ModelSpace(tr As Transaction) As BlockTableRecord
        Dim bt As BlockTable = tr.GetObject(Doc.Database.BlockTableId, OpenMode.ForRead)
        ' The block table is only read, but model space is opened for write so callers can append
        ' to it.
        Return tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
    End Function

    Private Sub EnsureLayer(tr As Transaction, layer As String)
        ' The layer table is opened for write on every call; a missing layer is created with
        ' default properties inside the caller's transaction, so it is committed together with the
        ' entity.
        Dim lt As LayerTable = tr.GetObject(Doc.Database.LayerTableId, OpenMode.ForWrite)
        If Not lt.Has(layer) Then
            Dim ltr As New LayerTableRecord With {.Name = layer}
            lt.Add(ltr)
            tr.AddNewlyCreatedDBObject(ltr, True)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Unsaved changes to the open document are dropped.
        If Doc IsNot Nothing Then Doc.CloseAndDiscard()
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class
