' Stand-in for the CAD host's API (not the host): command registration attribute and runtime class info.
' No type named Exception lives here (the plug-in imports this namespace and catches System.Exception).

Namespace Teigha.Runtime

    ''' <summary>Marks a method as a host command with the given global name.</summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=False)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Private ReadOnly _globalName As String

        Public Sub New(globalName As String)
            _globalName = globalName
        End Sub

        Public ReadOnly Property GlobalName As String
            Get
                Return _globalName
            End Get
        End Property
    End Class

    ''' <summary>The runtime class of a database object: its class name (e.g. "AcDbBlockReference") and DXF name (e.g. "INSERT").</summary>
    Public Class RXClass
        Private ReadOnly _name As String
        Private ReadOnly _dxfName As String

        Public Sub New(name As String, dxfName As String)
            _name = name
            _dxfName = dxfName
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property DxfName As String
            Get
                Return _dxfName
            End Get
        End Property
    End Class

End Namespace
