' Joins a user-selected set of lines and arcs into lightweight polylines in model space, then
' erases the originals. MyPolyline gathers the selection and hands the ids to DwgPolyLine.
' DwgPolyLine grows one polyline by repeatedly attaching any curve whose start or end point
' coincides with either end of the chain, removing each used id from the shared collection. Curves
' that never connect start a new polyline through a recursive call, so every selected curve ends
' up in some polyline. GetBulge and PtSide turn each arc into a signed vertex bulge, and
' DrawEntity adds each finished polyline to the database.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput


Public Class 把直线和圆弧合并成PL

    <CommandMethod("ToPLTest")> _
    Public Sub MyPolyline()

        Dim DocLock As DocumentLock   '锁命令
        Dim Edt As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        DocLock = Application.DocumentManager.MdiActiveDocument.LockDocument()
        Try

            Dim Sel As PromptSelectionResult = Nothing
            Dim SelFilter As SelectionFilter
            ' The single DXF start-type entry holds a comma-separated list, so both LINE and ARC
            ' entities pass the filter and every id can later be opened as a Curve.
            Dim FilterList(0) As TypedValue
            With FilterList
                .SetValue(New TypedValue(DxfCode.Start, "Line,Arc"), 0)
            End With
            SelFilter = New SelectionFilter(FilterList)
            Dim Peo As New PromptSelectionOptions
            Peo.MessageForAdding = "选择线与圆弧"
            Sel = Edt.GetSelection(Peo, SelFilter)
            Dim tmpobjids As ObjectId()
            Dim oId As ObjectId
            If Sel.Status = PromptStatus.OK AndAlso Sel.Value IsNot Nothing Then
                Dim selset As SelectionSet = Sel.Value
                tmpobjids = selset.GetObjectIds()
                Dim objidc As New ObjectIdCollection
                For Each oId In tmpobjids
                    objidc.Add(oId)
                Next
                ' A lone curve is left untouched, because at least two ids are needed before
                ' anything is joined or erased.
                If objidc.Count > 1 Then
                    DwgPolyLine(objidc)

                    Dim dbDwgTmp As Database

                    ' Erasure walks tmpobjids rather than objidc, because DwgPolyLine removes ids
                    ' from the collection it is given and leaves it empty. Each original is erased
                    ' in its own committed transaction, after the polylines have been added.
                    For Each idTmp As ObjectId In tmpobjids

                        dbDwgTmp = HostApplicationServices.WorkingDatabase
                        Using transTha As Transaction = dbDwgTmp.TransactionManager.StartTransaction

                            Dim EntityTmp As Entity = CType(transTha.GetObject(idTmp, OpenMode.ForWrite, False), Entity)
                            '将原线图元删除  
                            EntityTmp.Erase()
                            transTha.Commit()
                        End Using

                    Next
                End If
            End If
        Finally
            ' Releases the document lock on every path, including when selection or joining
            ' throws.
            DocLock.Dispose()
        End Try
    End Sub

    Private Sub DwgPolyLine(ByVal ObjectIdC As ObjectIdCollection)
        Dim dbDwg As Database
        Dim LayName As String
        Dim NewPolyline As Polyline
        Dim SureEntity As Boolean

        NewPolyline = New Polyline()
        SureEntity = True
        LayName = ""

        dbDwg = HostApplicationServices.WorkingDatabase
        Using transTha As Transaction = dbDwg.TransactionManager.StartTransaction

            ' The new polyline takes the layer of whichever curve is first in the collection for
            ' this chain.
            Dim Entity As Entity = CType(transTha.GetObject(ObjectIdC(0), OpenMode.ForRead), Entity)
            LayName = Entity.Layer
        End Using


        ' Each pass attaches at most one curve and then rescans from the start, since Exit For
        ' must follow ObjectIdC.Remove on the collection being enumerated. When a full pass finds
        ' no match, the last curve tried leaves SureEntity False and the chain is finished.
        Do While SureEntity = True
            For Each Entobj As ObjectId In ObjectIdC
                Using trans As Transaction = dbDwg.TransactionManager.StartTransaction

                    Dim LineEnt As Curve = CType(trans.GetObject(Entobj, OpenMode.ForWrite, False), Curve)
                    Dim EntType As String
                    EntType = LineEnt.GetType.Name
                    ' An empty polyline always takes the first id, so every call consumes at least
                    ' one curve and the recursion ends.
                    If NewPolyline.NumberOfVertices = 0 Then
                        If EntType = "Arc" Then
                            NewPolyline.AddVertexAt(0, (LineEnt.StartPoint.Convert2d(New Plane())), GetBulge(LineEnt, True), 0, 0)
                        Else
                            NewPolyline.AddVertexAt(0, (LineEnt.StartPoint.Convert2d(New Plane())), 0, 0, 0)
                        End If
                        NewPolyline.AddVertexAt(1, (LineEnt.EndPoint.Convert2d(New Plane())), 0, 0, 0)
                        ObjectIdC.Remove(Entobj)
                        SureEntity = True
                        Exit For
                    End If
                    ' A curve touching the first vertex is prepended at index 0 with its far end
                    ' point. The bulge stored there covers the new segment running toward the old
                    ' start, so an arc travelled end-to-start uses GetBulge with False. Point3d
                    ' equality compares within the global tolerance.
                    If LineEnt.StartPoint = NewPolyline.GetPoint3dAt(0) Then
                        If EntType = "Arc" Then
                            NewPolyline.AddVertexAt(0, (LineEnt.EndPoint.Convert2d(New Plane())), GetBulge(LineEnt, False), 0, 0)
                        Else
                            NewPolyline.AddVertexAt(0, (LineEnt.EndPoint.Convert2d(New Plane())), 0, 0, 0)
                        End If
                        ObjectIdC.Remove(Entobj)
                        SureEntity = True
                        Exit For
                    End If
                    If LineEnt.EndPoint = NewPolyline.GetPoint3dAt(0) Then
                        If EntType = "Arc" Then
                            NewPolyline.AddVertexAt(0, (LineEnt.StartPoint.Convert2d(New Plane())), GetBulge(LineEnt, True), 0, 0)
                        Else
                            NewPolyline.AddVertexAt(0, (LineEnt.StartPoint.Convert2d(New Plane())), 0, 0, 0)
                        End If
                        ObjectIdC.Remove(Entobj)
                        SureEntity = True
                        Exit For
                    End If
                    ' A curve touching the last vertex is appended. Because a vertex's bulge
                    ' describes the segment leaving it, the arc's bulge is written onto the
                    ' current last vertex before the new end point is added with bulge 0.
                    If LineEnt.StartPoint = NewPolyline.GetPoint3dAt(NewPolyline.NumberOfVertices - 1) Then
                        If EntType = "Arc" Then
                            NewPolyline.SetBulgeAt(NewPolyline.NumberOfVertices - 1, GetBulge(LineEnt, True))
                        End If
                        NewPolyline.AddVertexAt(NewPolyline.NumberOfVertices, (LineEnt.EndPoint.Convert2d(New Plane())), 0, 0, 0)
                        ObjectIdC.Remove(Entobj)
                        SureEntity = True
                        Exit For
                    End If
                    If LineEnt.EndPoint = NewPolyline.GetPoint3dAt(NewPolyline.NumberOfVertices - 1) Then
                        If EntType = "Arc" Then
                            NewPolyline.SetBulgeAt((NewPolyline.NumberOfVertices - 1), GetBulge(LineEnt, False))
                        End If
                        NewPolyline.AddVertexAt(NewPolyline.NumberOfVertices, (LineEnt.StartPoint.Convert2d(New Plane())), 0, 0, 0)
                        ObjectIdC.Remove(Entobj)
                        SureEntity = True
                        Exit For
                    End If
                    SureEntity = False
                    trans.Commit()
                End Using
            Next
            If ObjectIdC.Count < 1 Then SureEntity = False
        Loop
        NewPolyline.Layer = LayName
        DrawEntity(NewPolyline)

        ' Curves that never touched this chain start a fresh polyline, with its own layer, in a
        ' recursive call.
        If ObjectIdC.Count > 0 Then
            DwgPolyLine(ObjectIdC)
        End If

    End Sub

    ''' <summary>
    ''' Returns the bulge (tangent of a quarter of the included angle) as sagitta over half the
    ''' chord. Its sign depends on which side of the chord the arc's midpoint lies for the requested
    ''' direction of travel.
    ''' </summary>
    Private Function GetBulge(ByVal A As Arc, ByVal StartToEnd As Boolean) As Double
        Dim ArcAngle As Double
        Dim Sagitta As Double
        Dim Chord As Double

        Chord = A.StartPoint.GetVectorTo(A.EndPoint).Length
        ' Arc angles run counterclockwise from start to end, so a negative difference means the
        ' arc crosses angle zero and needs a full turn added. For example, a start of 350° and an
        ' end of 10° gives 20°.
        ArcAngle = A.EndAngle - A.StartAngle
        If ArcAngle < 0 Then ArcAngle = (2 * Math.PI) + ArcAngle
        ' Past half a turn, the arc lies on the far side of the center, so the sagitta is the
        ' radius plus the center-to-chord distance. Math.Max keeps rounding from making the root's
        ' argument negative near a semicircle.
        If ArcAngle > Math.PI Then
            ' The bulge is the sagitta over half the chord. A radius 1 quarter arc gives chord
            ' 1.414, sagitta 0.293 and bulge 0.414. A semicircle gives bulge 1.
            Sagitta = A.Radius + Math.Sqrt(Math.Max(0, A.Radius ^ 2 - (Chord / 2) ^ 2))
        Else
            Sagitta = A.Radius - Math.Sqrt(Math.Max(0, A.Radius ^ 2 - (Chord / 2) ^ 2))
        End If
        ' Half of the total arc length gives the point halfway along the arc.
        Dim MidPoint As Point3d = A.GetPointAtDist(A.GetDistanceAtParameter(A.EndParam) / 2)
        Dim D As Double

        If StartToEnd = True Then
            D = PtSide(A.StartPoint, MidPoint, A.EndPoint)
        Else
            D = PtSide(A.EndPoint, MidPoint, A.StartPoint)
        End If

        ' For the radius 1 arc from (1,0) to (0,1), the midpoint (0.707,0.707) gives D = -0.414
        ' start-to-end, so the bulge is positive for counterclockwise travel. End-to-start gives D
        ' = 0.414 and a negative bulge. If D is 0, neither branch returns and the function yields
        ' the Double default 0.
        If D > 0 Then
            Return (-(Sagitta / (Chord / 2)))
        ElseIf D < 0 Then
            Return (Sagitta / (Chord / 2))
        End If

    End Function

    ''' <summary>
    ''' Returns the Z of the cross product of pt1→pt3 with pt1→pt2, ignoring Z coordinates. The
    ''' result is positive when pt2 lies left of the direction pt1→pt3, negative when it lies right,
    ''' and zero when the points are collinear.
    ''' </summary>
    Private Shared Function PtSide(ByVal pt1 As Point3d, ByVal pt2 As Point3d, ByVal pt3 As Point3d) As Double
        Dim vect1 As Vector3d = pt1.GetVectorTo(pt2)
        Dim vect2 As Vector3d = pt1.GetVectorTo(pt3)
        Return (vect2.X * vect1.Y - vect1.X * vect2.Y)
    End Function

    ''' <summary>
    ''' Appends ent to the working database's model space in its own transaction and returns the new
    ''' id. An AutoCAD runtime failure is written to the command line and ObjectId.Null is returned.
    ''' </summary>
    Public Function DrawEntity(ByVal ent As Entity) As ObjectId
        Dim Edt As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Try
            Dim db As Database = HostApplicationServices.WorkingDatabase
            Using trans As Transaction = db.TransactionManager.StartTransaction

                Dim blkTbl As BlockTable = CType(trans.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
                Dim blkTblRec As BlockTableRecord = CType(trans.GetObject(blkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)
                blkTblRec.AppendEntity(ent)
                trans.AddNewlyCreatedDBObject(ent, True)
                trans.Commit()
            End Using
            Return ent.ObjectId
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Edt.WriteMessage(ex.Message)
            Return ObjectId.Null
        End Try
    End Function

End Class
