' Stand-in for the CAD program's .NET API (Autodesk.AutoCAD.Geometry), not the real one.
Namespace Autodesk.AutoCAD.Geometry

	<Serializable()> Public Structure Point3d
		Public ReadOnly Property X As Double
		Public ReadOnly Property Y As Double
		Public ReadOnly Property Z As Double
		Public Sub New(x As Double, y As Double, z As Double)
			_X = x : _Y = y : _Z = z
		End Sub
		Public Shared ReadOnly Property Origin As Point3d = New Point3d(0, 0, 0)
		Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
			Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
		End Operator
		Public Shared Operator +(a As Point3d, v As Vector3d) As Point3d
			Return New Point3d(a.X + v.X, a.Y + v.Y, a.Z + v.Z)
		End Operator
		Public Function DistanceTo(point As Point3d) As Double
			Return (point - Me).Length
		End Function
		Public Function TransformBy(leftSide As Matrix3d) As Point3d
			Dim r As Double() = leftSide.Apply(X, Y, Z)
			Return New Point3d(r(0), r(1), r(2))
		End Function
	End Structure

	<Serializable()> Public Structure Vector3d
		Public ReadOnly Property X As Double
		Public ReadOnly Property Y As Double
		Public ReadOnly Property Z As Double
		Public Sub New(x As Double, y As Double, z As Double)
			_X = x : _Y = y : _Z = z
		End Sub
		Public Shared ReadOnly Property ZAxis As Vector3d = New Vector3d(0, 0, 1)
		Public ReadOnly Property Length As Double
			Get
				Return Math.Sqrt(DotProduct(Me))
			End Get
		End Property
		Public Function DotProduct(v As Vector3d) As Double
			Return X * v.X + Y * v.Y + Z * v.Z
		End Function
		Public Shared Operator *(v As Vector3d, factor As Double) As Vector3d
			Return New Vector3d(v.X * factor, v.Y * factor, v.Z * factor)
		End Operator
		' The stand-in's Plane is always the XY plane, so this drops Z.
		Public Function Convert2d(plane As Plane) As Vector2d
			Return New Vector2d(X, Y)
		End Function
	End Structure

	<Serializable()> Public Structure Vector2d
		Public ReadOnly Property X As Double
		Public ReadOnly Property Y As Double
		Public Sub New(x As Double, y As Double)
			_X = x : _Y = y
		End Sub
		' From the X axis, counter-clockwise, in [0, 2π).
		Public ReadOnly Property Angle As Double
			Get
				Dim a As Double = Math.Atan2(Y, X)
				Return If(a < 0, a + 2 * Math.PI, a)
			End Get
		End Property
	End Structure

	<Serializable()> Public Structure Scale3d
		Public ReadOnly Property X As Double
		Public ReadOnly Property Y As Double
		Public ReadOnly Property Z As Double
		Public Sub New(x As Double, y As Double, z As Double)
			_X = x : _Y = y : _Z = z
		End Sub
	End Structure

	' New() is the XY plane through the origin (the only plane the stand-in knows).
	Public Class Plane
	End Class

	' 4x4 matrix, row-major; a default (empty) Matrix3d is the identity.
	<Serializable()> Public Structure Matrix3d
		Private ReadOnly M As Double()
		Public Sub New(data As Double())
			M = CType(data.Clone(), Double())
		End Sub
		Private Function E(r As Integer, c As Integer) As Double
			If M Is Nothing Then Return If(r = c, 1.0, 0.0)
			Return M(r * 4 + c)
		End Function
		Friend Function Apply(x As Double, y As Double, z As Double) As Double()
			Dim r(2) As Double
			For i As Integer = 0 To 2 : r(i) = E(i, 0) * x + E(i, 1) * y + E(i, 2) * z + E(i, 3) : Next
			Return r
		End Function
		Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
			Dim r(15) As Double
			For i As Integer = 0 To 3
				For j As Integer = 0 To 3
					For k As Integer = 0 To 3
						r(i * 4 + j) += a.E(i, k) * b.E(k, j)
					Next
				Next
			Next
			Return New Matrix3d(r)
		End Operator
		Public Shared Function Displacement(vector As Vector3d) As Matrix3d
			Return New Matrix3d({1, 0, 0, vector.X, 0, 1, 0, vector.Y, 0, 0, 1, vector.Z, 0, 0, 0, 1})
		End Function
		Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
			Dim a As Vector3d = axis * (1 / axis.Length)
			Dim x As Double = a.X, y As Double = a.Y, z As Double = a.Z
			Dim c As Double = Math.Cos(angle), s As Double = Math.Sin(angle), t As Double = 1 - c
			Dim r As New Matrix3d({t * x * x + c, t * x * y - z * s, t * x * z + y * s, 0,
								   t * x * y + z * s, t * y * y + c, t * y * z - x * s, 0,
								   t * x * z - y * s, t * y * z + x * s, t * z * z + c, 0, 0, 0, 0, 1})
			Return Displacement(center - Point3d.Origin) * r * Displacement(Point3d.Origin - center)
		End Function
	End Structure

End Namespace
