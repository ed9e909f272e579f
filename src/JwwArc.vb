' Turns one arc record from a binary drawing file into a ZWCAD entity: a Circle or Arc for round
' shapes, or an Ellipse when the oblateness is applied. ReadCircleData fills the fields in file
' order, and then one of four builders runs. Draw and DrawEllipse add the entity to the active
' document, while DefineBlockReference and DefineEllipseBlockReference add it to the block named
' strName. Every path treats an m_dArcAngle within 0.000001 of PAI2 as a full shape. Every path
' also takes its layer from the header's name table and its colour, linetype and lineweight from
' m_udtObjAttribute.
Imports ZcApp = ZwSoft.ZwCAD

Public Structure JwwArc
    Public m_udtObjAttribute As JwwObjAttribute
    Public m_dStartX As Double
    Public m_dStartY As Double
    ''' <summary>
    ''' Used as the circle or arc radius, and as the length of the ellipse's major axis, which
    ''' starts along X before the slope rotation.
    ''' </summary>
    Public m_dRadius As Double
    Public m_dStartAngle As Double
    Public m_dArcAngle As Double
    ''' <summary>
    ''' Added to both arc angles in InsertArc, and used as the rotation angle applied to a finished
    ''' ellipse.
    ''' </summary>
    Public m_dSlopeAngle As Double
    ''' <summary>
    ''' Passed as the ellipse radius ratio, and used as the tangent scale in EllipseAngle.
    ''' </summary>
    Public m_dOblateness As Double
    Public m_iFullCircleFlg As Integer

    ''' <summary>
    ''' Reads the attribute block first, then each value in declaration order with FileGet, so the
    ''' order of these calls must match the record layout in the file.
    ''' </summary>
    Public Sub ReadCircleData(ByRef iFileNumber As Integer)
        m_udtObjAttribute.ReadObjAttributeData(iFileNumber)
        FileGet(iFileNumber, m_dStartX)
        FileGet(iFileNumber, m_dStartY)
        FileGet(iFileNumber, m_dRadius)
        FileGet(iFileNumber, m_dStartAngle)
        FileGet(iFileNumber, m_dArcAngle)
        FileGet(iFileNumber, m_dSlopeAngle)
        FileGet(iFileNumber, m_dOblateness)
        FileGet(iFileNumber, m_iFullCircleFlg)
    End Sub

    Public Sub DefineBlockReference(ByVal strName As String, ByRef udtHeader As JwwFileHeader, Optional ByVal iPenColor As Integer = -1)
        Dim zcDoc As ZcApp.ApplicationServices.Document
        zcDoc = ZcApp.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        ' A sweep within 0.000001 of PAI2 either way becomes a Circle, so a sweep of PAI2 -
        ' 0.0000005 draws a full circle and ignores the start angle.
        If (m_dArcAngle - PAI2 < 0.000001) And (m_dArcAngle - PAI2 > -0.000001) Then
            Dim zcCircle As New ZcApp.DatabaseServices.Circle
            zcCircle.Center = New ZcApp.Geometry.Point3d(m_dStartX, m_dStartY, 0)
            InsertCircle(zcCircle, udtHeader)
            ' Adds the entity to the block named strName rather than to the drawing, which is the
            ' only difference from Draw.
            CreateZcadObjectInBlock(strName, zcDoc, zcCircle)
        Else
            Dim zcArc As New ZcApp.DatabaseServices.Arc
            InsertArc(zcArc, udtHeader)
            CreateZcadObjectInBlock(strName, zcDoc, zcArc)
        End If

    End Sub

    ''' <summary>
    ''' Builds the same ellipse as DrawEllipse but places it in block strName; like DrawEllipse, it
    ''' overwrites m_dStartAngle, so the structure no longer holds the start angle read from the
    ''' file.
    ''' </summary>
    Public Sub DefineEllipseBlockReference(ByVal strName As String, ByRef udtHeader As JwwFileHeader, Optional ByVal iPenColor As Integer = -1)
        Dim ptCenter As ZcApp.Geometry.Point3d
        Dim zcEllipse As ZcApp.DatabaseServices.Ellipse
        Dim EndAngle As Double

        Dim zcDoc As ZcApp.ApplicationServices.Document = ZcApp.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim zcDB As ZcApp.DatabaseServices.Database
        zcDB = zcDoc.Database
        Dim ucsXDir As ZcApp.Geometry.Vector3d = zcDB.Ucsxdir  ' UCS'X
        Dim ucsYDir As ZcApp.Geometry.Vector3d = zcDB.Ucsydir  ' UCS'Y
        Dim ucsNormal As ZcApp.Geometry.Vector3d = ucsXDir.CrossProduct(ucsYDir)
        Dim normal As ZcApp.Geometry.Vector3d = ucsNormal.GetNormal

        If (m_dArcAngle - PAI2 < 0.000001) And (m_dArcAngle - PAI2 > -0.000001) Then
            ptCenter = New ZcApp.Geometry.Point3d(m_dStartX, m_dStartY, 0)
            zcEllipse = New ZcApp.DatabaseServices.Ellipse(ptCenter, normal, New ZcApp.Geometry.Vector3d(m_dRadius, 0, 0), m_dOblateness, 0, PAI2)
        Else
            ' A negative sweep is turned into a positive one by swapping the ends: start 1 with
            ' sweep -0.5 gives start 0.5 and end 1.
            If 0 < m_dArcAngle Then
                EndAngle = m_dStartAngle + m_dArcAngle
            Else
                EndAngle = m_dStartAngle
                m_dStartAngle = EndAngle + m_dArcAngle
            End If

            'increase 2PI or decrease 2PI for making startAngle < endAngle
            m_dStartAngle = m_dStartAngle - Int(m_dStartAngle / PAI2) * PAI2
            ' Int floors, so both ends land in [0, PAI2); for example, -1 becomes PAI2 - 1, which
            ' is what EllipseAngle's quadrant tests expect.
            EndAngle = EndAngle - Int(EndAngle / PAI2) * PAI2

            m_dStartAngle = EllipseAngle(m_dStartAngle)
            EndAngle = EllipseAngle(EndAngle)

            ' If wrapping put the end at or before the start, the start moves back one full turn
            ' so the range increases; start 5.5 with end PAI2 + 0.2 becomes start 5.5 - PAI2 and
            ' end 0.2.
            If EndAngle <= m_dStartAngle Then
                m_dStartAngle = m_dStartAngle - PAI2
            End If

            ptCenter = New ZcApp.Geometry.Point3d(m_dStartX, m_dStartY, 0)
            zcEllipse = New ZcApp.DatabaseServices.Ellipse(ptCenter, normal, New ZcApp.Geometry.Vector3d(m_dRadius, 0, 0), m_dOblateness, m_dStartAngle, EndAngle)
        End If

        Dim ucs As ZcApp.Geometry.Matrix3d = zcDoc.Editor.CurrentUserCoordinateSystem
        Dim ucsAxes As ZcApp.Geometry.CoordinateSystem3d = ucs.CoordinateSystem3d
        ' The ellipse is built with its major axis on X, and this rotation about the current UCS Z
        ' axis through the centre turns it by m_dSlopeAngle.
        Dim rotationMatrix3d As ZcApp.Geometry.Matrix3d = ZcApp.Geometry.Matrix3d.Rotation(m_dSlopeAngle, ucsAxes.Zaxis, zcEllipse.Center)
        zcEllipse.TransformBy(rotationMatrix3d)
        Dim strLayerName As String = udtHeader.m_strLayName(m_udtObjAttribute.m_shtGLayer, m_udtObjAttribute.m_shtLayer)
        ' Spaces become ChrW(12288), and the hex group and layer indices are put in front; group
        ' 1, layer 10 and name "A" give "1-AA".
        strLayerName = strLayerName.Replace(" ", ChrW(12288))
        strLayerName = m_udtObjAttribute.m_shtGLayer.ToString("X") & "-" & m_udtObjAttribute.m_shtLayer.ToString("X") & strLayerName
        zcEllipse.Layer = strLayerName
        zcEllipse.ColorIndex = m_udtObjAttribute.ColorIndex()
        LoadLineType()
        zcEllipse.Linetype = m_udtObjAttribute.GetLineStyle
        zcEllipse.LineWeight = m_udtObjAttribute.GetLineWeight

        CreateZcadObjectInBlock(strName, zcDoc, zcEllipse)

    End Sub


    Public Sub Draw(ByRef udtHeader As JwwFileHeader, Optional ByVal iPenColor As Integer = -1)
        Dim zcDoc As ZcApp.ApplicationServices.Document = ZcApp.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        If (m_dArcAngle - PAI2 < 0.000001) And (m_dArcAngle - PAI2 > -0.000001) Then
            Dim zcCircle As New ZcApp.DatabaseServices.Circle
            zcCircle.Center = New ZcApp.Geometry.Point3d(m_dStartX, m_dStartY, 0)
            InsertCircle(zcCircle, udtHeader)
            CreateZcadObject(zcDoc, zcCircle)
        Else
            Dim zcArc As New ZcApp.DatabaseServices.Arc
            InsertArc(zcArc, udtHeader)
            CreateZcadObject(zcDoc, zcArc)
        End If
    End Sub


    Private Sub InsertCircle(ByRef zcCircle As ZcApp.DatabaseServices.Circle, ByRef udtHeader As JwwFileHeader, Optional ByVal iPenColor As Integer = -1)
        zcCircle.Center = New ZcApp.Geometry.Point3d(m_dStartX, m_dStartY, 0)
        zcCircle.Radius = m_dRadius
        ' SetDatabaseDefaults resets layer, colour, linetype and lineweight, so it must run before
        ' those properties are assigned below or it would overwrite them.
        zcCircle.SetDatabaseDefaults()
        Dim strLayerName As String = udtHeader.m_strLayName(m_udtObjAttribute.m_shtGLayer, m_udtObjAttribute.m_shtLayer)
        strLayerName = strLayerName.Replace(" ", ChrW(12288))
        strLayerName = m_udtObjAttribute.m_shtGLayer.ToString("X") & "-" & m_udtObjAttribute.m_shtLayer.ToString("X") & strLayerName
        zcCircle.Layer = strLayerName
        zcCircle.ColorIndex = m_udtObjAttribute.ColorIndex()
        LoadLineType()
        zcCircle.Linetype = m_udtObjAttribute.GetLineStyle
        zcCircle.LineWeight = m_udtObjAttribute.GetLineWeight

    End Sub

    Private Sub InsertArc(ByRef zcArc As ZcApp.DatabaseServices.Arc, ByRef udtHeader As JwwFileHeader, Optional ByVal iPenColor As Integer = -1)
        zcArc.Center = New ZcApp.Geometry.Point3d(m_dStartX, m_dStartY, 0)
        zcArc.Radius = m_dRadius
        ' The sweep is shifted by the slope and the ends are ordered so the arc runs
        ' counterclockwise; start 1, slope 0.5 and sweep -0.5 give StartAngle 1.0 and EndAngle
        ' 1.5.
        If 0 < m_dArcAngle Then
            zcArc.EndAngle = m_dStartAngle + m_dSlopeAngle + m_dArcAngle
            zcArc.StartAngle = m_dStartAngle + m_dSlopeAngle
        Else
            zcArc.StartAngle = m_dStartAngle + m_dSlopeAngle + m_dArcAngle
            zcArc.EndAngle = m_dStartAngle + m_dSlopeAngle
        End If
        zcArc.SetDatabaseDefaults()
        Dim strLayerName As String = udtHeader.m_strLayName(m_udtObjAttribute.m_shtGLayer, m_udtObjAttribute.m_shtLayer)
        strLayerName = strLayerName.Replace(" ", ChrW(12288))
        strLayerName = m_udtObjAttribute.m_shtGLayer.ToString("X") & "-" & m_udtObjAttribute.m_shtLayer.ToString("X") & strLayerName
        zcArc.Layer = strLayerName
        zcArc.ColorIndex = m_udtObjAttribute.ColorIndex
        LoadLineType()
        zcArc.Linetype = m_udtObjAttribute.GetLineStyle
        zcArc.LineWeight = m_udtObjAttribute.GetLineWeight
    End Sub

    ''' <summary>
    ''' Follows the same angle and attribute steps as DefineEllipseBlockReference but adds the
    ''' ellipse to the active document.
    ''' </summary>
    Public Sub DrawEllipse(ByRef udtHeader As JwwFileHeader, Optional ByVal iPenColor As Integer = -1)
        Dim ptCenter As ZcApp.Geometry.Point3d
        Dim zcEllipse As ZcApp.DatabaseServices.Ellipse
        Dim EndAngle As Double

        Dim zcDoc As ZcApp.ApplicationServices.Document = ZcApp.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim zcDB As ZcApp.DatabaseServices.Database
        zcDB = zcDoc.Database
        Dim ucsXDir As ZcApp.Geometry.Vector3d = zcDB.Ucsxdir  ' UCS'X
        Dim ucsYDir As ZcApp.Geometry.Vector3d = zcDB.Ucsydir  ' UCS'Y
        Dim ucsNormal As ZcApp.Geometry.Vector3d = ucsXDir.CrossProduct(ucsYDir)
        Dim normal As ZcApp.Geometry.Vector3d = ucsNormal.GetNormal

        If (m_dArcAngle - PAI2 < 0.000001) And (m_dArcAngle - PAI2 > -0.000001) Then
            ptCenter = New ZcApp.Geometry.Point3d(m_dStartX, m_dStartY, 0)
            zcEllipse = New ZcApp.DatabaseServices.Ellipse(ptCenter, normal, New ZcApp.Geometry.Vector3d(m_dRadius, 0, 0), m_dOblateness, 0, PAI2)
        Else
            If 0 < m_dArcAngle Then
                EndAngle = m_dStartAngle + m_dArcAngle
            Else
                EndAngle = m_dStartAngle
                m_dStartAngle = EndAngle + m_dArcAngle
            End If

            'increase 2PI or decrease 2PI for making startAngle < endAngle
            m_dStartAngle = m_dStartAngle - Int(m_dStartAngle / PAI2) * PAI2
            EndAngle = EndAngle - Int(EndAngle / PAI2) * PAI2

            m_dStartAngle = EllipseAngle(m_dStartAngle)
            EndAngle = EllipseAngle(EndAngle)

            If EndAngle <= m_dStartAngle Then
                m_dStartAngle = m_dStartAngle - PAI2
            End If

            ptCenter = New ZcApp.Geometry.Point3d(m_dStartX, m_dStartY, 0)
            zcEllipse = New ZcApp.DatabaseServices.Ellipse(ptCenter, normal, New ZcApp.Geometry.Vector3d(m_dRadius, 0, 0), m_dOblateness, m_dStartAngle, EndAngle)
        End If

        Dim ucs As ZcApp.Geometry.Matrix3d = zcDoc.Editor.CurrentUserCoordinateSystem
        Dim ucsAxes As ZcApp.Geometry.CoordinateSystem3d = ucs.CoordinateSystem3d
        Dim rotationMatrix3d As ZcApp.Geometry.Matrix3d = ZcApp.Geometry.Matrix3d.Rotation(m_dSlopeAngle, ucsAxes.Zaxis, zcEllipse.Center)
        zcEllipse.TransformBy(rotationMatrix3d)
        Dim strLayerName As String = udtHeader.m_strLayName(m_udtObjAttribute.m_shtGLayer, m_udtObjAttribute.m_shtLayer)
        strLayerName = strLayerName.Replace(" ", ChrW(12288))
        strLayerName = m_udtObjAttribute.m_shtGLayer.ToString("X") & "-" & m_udtObjAttribute.m_shtLayer.ToString("X") & strLayerName
        zcEllipse.Layer = strLayerName
        zcEllipse.ColorIndex = m_udtObjAttribute.ColorIndex()
        LoadLineType()
        zcEllipse.Linetype = m_udtObjAttribute.GetLineStyle
        zcEllipse.LineWeight = m_udtObjAttribute.GetLineWeight

        CreateZcadObject(zcDoc, zcEllipse)
    End Sub

    ''' <summary>
    ''' Maps an angle in [0, PAI2) to one whose tangent is the input's tangent times m_dOblateness,
    ''' keeping the result in the input's quadrant; with oblateness 0.5, an input of π/4 returns
    ''' atan(0.5), about 0.4636.
    ''' </summary>
    Private Function EllipseAngle(ByVal dAngle As Double) As Double
        ' An input of exactly 0 matches no branch and returns the default value 0, which equals
        ' the mapped value at 0.
        If (dAngle > 0) And (dAngle < 1.570796326794895) Then
            EllipseAngle = Math.Atan(Math.Tan(dAngle) * m_dOblateness)
        ElseIf (dAngle >= 1.570796326794895) And (dAngle < PAI) Then
            EllipseAngle = PAI - Math.Atan(Math.Tan(PAI - dAngle) * m_dOblateness)
        ElseIf (dAngle >= PAI) And (dAngle < 4.712388980384685) Then
            ' tan(π + θ) equals tan θ here, so the result falls in [π, 3π/2), like the
            ' other quadrants within [0, 2π).
            EllipseAngle = Math.Atan(Math.Tan(PAI + dAngle) * m_dOblateness) + PAI
        ElseIf (dAngle >= 4.712388980384685) And (dAngle < PAI2) Then
            ' The fourth quadrant mirrors the first around PAI2, so inputs just below PAI2 map to
            ' results just below PAI2.
            EllipseAngle = PAI2 - Math.Atan(Math.Tan(PAI2 - dAngle) * m_dOblateness)
        End If
    End Function
End Structure
