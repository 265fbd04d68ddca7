' Stand-in for the CAD host's API (not the host): the COM automation objects of a document
' (active layout, layouts, user coordinate systems, regen). Only I*/Ac* names live here.

Imports Teigha.DatabaseServices

Namespace BricscadApp

    ''' <summary>The COM view of a document.</summary>
    Public Interface IAcadDocument
        ''' <summary>The current layout (a BricscadDb.IAcadLayout); set it to one from Layouts to switch.</summary>
        Property ActiveLayout As Object
        ''' <summary>The layouts (a BricscadDb.IAcadLayouts): "Model" and the paper-space layouts.</summary>
        ReadOnly Property Layouts As Object
        ''' <summary>The current user coordinate system (a BricscadDb.IAcadUCS; Nothing while none has been made current).</summary>
        Property ActiveUCS As Object
        ''' <summary>The named user coordinate systems (a BricscadDb.IAcadUCSs).</summary>
        ReadOnly Property UserCoordinateSystems As Object
        ''' <summary>Regenerates the display.</summary>
        Sub Regen(WhichViewports As BricscadDb.AcRegenType)
    End Interface

    ''' <summary>The COM object of one Bricscad.ApplicationServices.Document (made by Document.GetAcadDocument).</summary>
    Public Class AcadDocument
        Implements IAcadDocument

        Private ReadOnly _doc As Bricscad.ApplicationServices.Document
        Private ReadOnly _ucss As BricscadDb.AcadUCSs
        Private _activeUCS As BricscadDb.IAcadUCS

        Friend Sub New(doc As Bricscad.ApplicationServices.Document)
            _doc = doc
            _ucss = New BricscadDb.AcadUCSs()
        End Sub

        Public Property ActiveLayout As Object Implements IAcadDocument.ActiveLayout
            Get
                Return New BricscadDb.AcadLayouts(_doc.Database).Item(_doc.CurrentLayoutName)
            End Get
            Set(value As Object)
                Dim lay = TryCast(value, BricscadDb.IAcadLayout)
                If lay Is Nothing Then Throw New ArgumentException("ActiveLayout takes a layout of this document.")
                ' Item throws for a name the drawing does not have.
                _doc.CurrentLayoutName = New BricscadDb.AcadLayouts(_doc.Database).Item(lay.Name).Name
            End Set
        End Property

        Public ReadOnly Property Layouts As Object Implements IAcadDocument.Layouts
            Get
                Return New BricscadDb.AcadLayouts(_doc.Database)
            End Get
        End Property

        Public Property ActiveUCS As Object Implements IAcadDocument.ActiveUCS
            Get
                Return _activeUCS
            End Get
            Set(value As Object)
                Dim ucs = TryCast(value, BricscadDb.IAcadUCS)
                If ucs Is Nothing Then Throw New ArgumentException("ActiveUCS takes a user coordinate system.")
                _activeUCS = ucs
            End Set
        End Property

        Public ReadOnly Property UserCoordinateSystems As Object Implements IAcadDocument.UserCoordinateSystems
            Get
                Return _ucss
            End Get
        End Property

        ''' <summary>The stand-in has no display, so there is nothing to regenerate.</summary>
        Public Sub Regen(WhichViewports As BricscadDb.AcRegenType) Implements IAcadDocument.Regen
        End Sub
    End Class

End Namespace

Namespace BricscadDb

    ''' <summary>Which viewports Regen regenerates.</summary>
    Public Enum AcRegenType
        acActiveViewport = 0
    End Enum

    ''' <summary>A layout of a document ("Model" or a paper-space layout).</summary>
    Public Interface IAcadLayout
        ReadOnly Property Name As String
    End Interface

    ''' <summary>The layouts of a document.</summary>
    Public Interface IAcadLayouts
        Function Item(name As String) As IAcadLayout
    End Interface

    ''' <summary>A named user coordinate system.</summary>
    Public Interface IAcadUCS
        ReadOnly Property Name As String
    End Interface

    ''' <summary>The named user coordinate systems of a document.</summary>
    Public Interface IAcadUCSs
        Function Add(Origin As Object, XAxisPoint As Object, YAxisPoint As Object, Name As String) As IAcadUCS
    End Interface

    ''' <summary>A layout, known by name.</summary>
    Public Class AcadLayout
        Implements IAcadLayout

        Private ReadOnly _name As String

        Friend Sub New(name As String)
            _name = name
        End Sub

        Public ReadOnly Property Name As String Implements IAcadLayout.Name
            Get
                Return _name
            End Get
        End Property
    End Class

    ''' <summary>"Model" plus the paper-space layouts of the database's layout dictionary, in tab order.</summary>
    Public Class AcadLayouts
        Implements IAcadLayouts

        Private ReadOnly _names As New List(Of String)

        Friend Sub New(db As Database)
            _names.Add("Model")
            Dim paper As New List(Of KeyValuePair(Of Integer, String))
            Using tr = db.TransactionManager.StartTransaction()
                Dim dict As DBDictionary = tr.GetObject(db.LayoutDictionaryId, OpenMode.ForRead)
                For Each entry As DBDictionaryEntry In dict
                    Dim lay As Layout = tr.GetObject(entry.Value, OpenMode.ForRead)
                    If Not String.Equals(lay.LayoutName, "Model", StringComparison.OrdinalIgnoreCase) Then
                        paper.Add(New KeyValuePair(Of Integer, String)(lay.TabOrder, lay.LayoutName))
                    End If
                Next
            End Using
            _names.AddRange(paper.OrderBy(Function(p) p.Key).Select(Function(p) p.Value))
        End Sub

        ''' <summary>The layout with that name (case-insensitive); throws ArgumentException when there is none.</summary>
        Public Function Item(name As String) As IAcadLayout Implements IAcadLayouts.Item
            For Each n In _names
                If String.Equals(n, name, StringComparison.OrdinalIgnoreCase) Then Return New AcadLayout(n)
            Next
            Throw New ArgumentException("No layout named '" & name & "'.")
        End Function
    End Class

    ''' <summary>A named user coordinate system: origin and the X and Y axis points.</summary>
    Public Class AcadUCS
        Implements IAcadUCS

        Private ReadOnly _name As String

        Friend Sub New(name As String)
            _name = name
        End Sub

        Public ReadOnly Property Name As String Implements IAcadUCS.Name
            Get
                Return _name
            End Get
        End Property
    End Class

    ''' <summary>The named user coordinate systems of one document.</summary>
    Public Class AcadUCSs
        Implements IAcadUCSs

        Private ReadOnly _items As New List(Of AcadUCS)

        Friend Sub New()
        End Sub

        ''' <summary>Adds a UCS by name (an existing one of that name is returned); its points are not kept.</summary>
        Public Function Add(Origin As Object, XAxisPoint As Object, YAxisPoint As Object, Name As String) As IAcadUCS Implements IAcadUCSs.Add
            If String.IsNullOrEmpty(Name) Then Throw New ArgumentException("A UCS needs a name.")
            Dim ucs = _items.FirstOrDefault(Function(u) String.Equals(u.Name, Name, StringComparison.OrdinalIgnoreCase))
            If ucs Is Nothing Then
                ucs = New AcadUCS(Name)
                _items.Add(ucs)
            End If
            Return ucs
        End Function
    End Class

End Namespace
