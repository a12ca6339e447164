' Extension that gives an IfcCartesianPoint three coordinates in one call.
Imports Xbim.Ifc4x3.GeometryResource
Imports Xbim.Ifc4x3.MeasureResource

Module IfcCartesianPointExtensions
    <Extension>
    Public Sub SetXYZ(ByVal p As IfcCartesianPoint, ByVal x As Double, ByVal y As Double, ByVal z As Double)
        ' AddRange appends, so a second call yields six coordinates.
        p.Coordinates.AddRange(New IfcLengthMeasure() {x, y, z})
    End Sub
End Module
