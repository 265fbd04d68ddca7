' STAND-IN: this assembly stands in for Microsoft.SqlServer.Types (SQL Server's spatial types).
' The served package's SqlGeometry needs a native Windows library and throws
' PlatformNotSupportedException here. Only the members the plug-in calls exist; reading and
' writing well-known text (WKT) is handed on to NetTopologySuite.
Imports NetTopologySuite.IO

Namespace Global.Microsoft.SqlServer.Types

    ''' <summary>
    ''' A planar geometry with its spatial reference ID, made from well-known text.
    ''' </summary>
    Public Class SqlGeometry
        Private ReadOnly pGeometry As NetTopologySuite.Geometries.Geometry

        Private Sub New(geometry As NetTopologySuite.Geometries.Geometry)
            pGeometry = geometry
        End Sub

        ''' <summary>
        ''' Reads the well-known text, for example "POLYGON ((0 0, 4 0, 4 3, 0 0))" or
        ''' "POINT (1 2 0)". Text that is not valid WKT (an open polygon ring included) throws, as
        ''' in SQL Server.
        ''' </summary>
        Public Shared Function STGeomFromText(text As System.Data.SqlTypes.SqlChars, srid As Integer) As SqlGeometry
            Dim geometry As NetTopologySuite.Geometries.Geometry = New WKTReader().Read(New String(text.Value))
            geometry.SRID = srid
            Return New SqlGeometry(geometry)
        End Function

        ''' <summary>
        ''' The well-known text in SQL Server's form: upper-case type, a space before the
        ''' parentheses, Z values written when the geometry has them ("POINT (1 2 0)").
        ''' </summary>
        Public Overrides Function ToString() As String
            ' NetTopologySuite tags the ordinates ("POINT Z(1 2 0)"); SQL Server does not.
            Dim wkt As String = New WKTWriter(4).Write(pGeometry)
            Return System.Text.RegularExpressions.Regex.Replace(wkt, " (?:ZM|Z|M) ?(?=\(|EMPTY)", " ")
        End Function
    End Class

End Namespace
