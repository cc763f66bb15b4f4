' Stand-in for the host's reference geometry: every 3D actor is an axis-aligned box, and rows carry
' the keys of their actors. Also the appearance (colour and transparency) the 3D view shows.
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.Units

Namespace Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry

    Public Structure AxisAlignedBoundingBox
        Public XMin, YMin, ZMin, XMax, YMax, ZMax As Double

        Public Sub New(xMin As Double, yMin As Double, zMin As Double, xMax As Double, yMax As Double, zMax As Double)
            Me.XMin = xMin : Me.YMin = yMin : Me.ZMin = zMin
            Me.XMax = xMax : Me.YMax = yMax : Me.ZMax = zMax
        End Sub

        Public Shared Operator =(a As AxisAlignedBoundingBox, b As AxisAlignedBoundingBox) As Boolean
            Return a.Equals(b)
        End Operator

        Public Shared Operator <>(a As AxisAlignedBoundingBox, b As AxisAlignedBoundingBox) As Boolean
            Return Not a.Equals(b)
        End Operator
    End Structure

    Public Structure Vertex3DWithNormal
        Public X, Y, Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    Public Class Triangle3DWithNormals
        Public Sub New(vertex1 As Vertex3DWithNormal, vertex2 As Vertex3DWithNormal, vertex3 As Vertex3DWithNormal)
            Me.Vertex1 = vertex1 : Me.Vertex2 = vertex2 : Me.Vertex3 = vertex3
        End Sub

        Public ReadOnly Property Vertex1 As Vertex3DWithNormal
        Public ReadOnly Property Vertex2 As Vertex3DWithNormal
        Public ReadOnly Property Vertex3 As Vertex3DWithNormal
    End Class

    Public Class Surface3D
        Public ReadOnly Property Triangles As New List(Of Triangle3DWithNormals)
    End Class

    Public Class ActorKey
    End Class

    Public Class Actor3D
        Public Sub New(box As AxisAlignedBoundingBox)
            AABB = box
            Helper = New Actor3DHelper(Me)
        End Sub

        Public ReadOnly Property Key As New ActorKey
        Public ReadOnly Property AABB As AxisAlignedBoundingBox
        Public ReadOnly Property Helper As Actor3DHelper
    End Class

    Public Class Actor3DHelper
        Private ReadOnly _actor As Actor3D

        Friend Sub New(actor As Actor3D)
            _actor = actor
        End Sub

        ''' <summary>The two triangles of the box's largest face; a horizontal face wins a tie.</summary>
        Public Function GetLargestSurface(name As String) As Surface3D
            Dim b = _actor.AABB
            Dim dx = b.XMax - b.XMin, dy = b.YMax - b.YMin, dz = b.ZMax - b.ZMin
            Dim corners As Vertex3DWithNormal()
            If dx * dy >= dx * dz AndAlso dx * dy >= dy * dz Then
                corners = {New Vertex3DWithNormal(b.XMin, b.YMin, b.ZMax), New Vertex3DWithNormal(b.XMax, b.YMin, b.ZMax),
                           New Vertex3DWithNormal(b.XMax, b.YMax, b.ZMax), New Vertex3DWithNormal(b.XMin, b.YMax, b.ZMax)}
            ElseIf dx * dz >= dy * dz Then
                corners = {New Vertex3DWithNormal(b.XMin, b.YMin, b.ZMin), New Vertex3DWithNormal(b.XMax, b.YMin, b.ZMin),
                           New Vertex3DWithNormal(b.XMax, b.YMin, b.ZMax), New Vertex3DWithNormal(b.XMin, b.YMin, b.ZMax)}
            Else
                corners = {New Vertex3DWithNormal(b.XMin, b.YMin, b.ZMin), New Vertex3DWithNormal(b.XMin, b.YMax, b.ZMin),
                           New Vertex3DWithNormal(b.XMin, b.YMax, b.ZMax), New Vertex3DWithNormal(b.XMin, b.YMin, b.ZMax)}
            End If
            Dim surface As New Surface3D
            surface.Triangles.Add(New Triangle3DWithNormals(corners(0), corners(1), corners(2)))
            surface.Triangles.Add(New Triangle3DWithNormals(corners(0), corners(2), corners(3)))
            Return surface
        End Function
    End Class

    Public Class ActorCollection
        Inherits List(Of Actor3D)

        Public Function TryGetActor(key As ActorKey, ByRef actor As Actor3D) As Boolean
            actor = Find(Function(item) item.Key Is key)
            Return actor IsNot Nothing
        End Function
    End Class

    Public Class ActorKeyCollection
        Inherits List(Of ActorKey)

        Public ReadOnly Property ActorKeys As IEnumerable(Of ActorKey)
            Get
                Return Me
            End Get
        End Property

        Public Sub Merge(keys As ActorKeyCollection)
            For Each key In keys
                If Not Contains(key) Then Add(key)
            Next
        End Sub
    End Class

    ''' <summary>The model's actors, measured in metres.</summary>
    Public Class ReferenceGeometryBase
        Public ReadOnly Property VolumeUnit As New VolumeUnit(DimensionalUnitName.Meter)
        Public ReadOnly Property Actors As New ActorCollection
    End Class

    Public NotInheritable Class ActorHelper
        Public Shared Function TryGetActors(row As Row, model As Model, ByRef actors As List(Of Actor3D)) As Boolean
            For Each key In row.ReferenceGeometry
                Dim actor As Actor3D = Nothing
                If model.ReferenceGeometry.Actors.TryGetActor(key, actor) Then actors.Add(actor)
            Next
            Return actors.Count > 0
        End Function
    End Class

    Public Enum TransparencyType
        None
        Percentage50
    End Enum

    Public Structure Transparency
        Public Sub New(type As TransparencyType)
            Me.Type = type
        End Sub

        Public ReadOnly Property Type As TransparencyType

        Public Shared Operator =(a As Transparency, b As Transparency) As Boolean
            Return a.Type = b.Type
        End Operator

        Public Shared Operator <>(a As Transparency, b As Transparency) As Boolean
            Return a.Type <> b.Type
        End Operator

        Public Overrides Function ToString() As String
            Return Type.ToString()
        End Function
    End Structure

    Public Class Appearance3D
        Public Sub New(color As Color, transparency As Transparency)
            Me.Color = color
            Me.Transparency = transparency
        End Sub

        Public ReadOnly Property Color As Color
        Public ReadOnly Property Transparency As Transparency
    End Class

End Namespace
