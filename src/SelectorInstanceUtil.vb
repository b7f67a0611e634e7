''' <summary>
''' Turns Grasshopper instance references into world-space geometry pieces and bounding boxes,
''' trying several sources in turn when data is missing or only partly loaded. ForEachWorldPiece
''' does the walking. It loads the reference, picks a parent transform through InstanceTransform,
''' and walks either the active document's instance definition or the Grasshopper model definition,
''' with ResolveRhinoInstanceDefinition as the last source. Every piece it hands to the callback is
''' a transformed duplicate that is disposed once the callback returns, so callers must copy
''' anything they keep. GetInstanceWorldBoundingBox unions those pieces. Most lookup failures are
''' swallowed and become Nothing, Unset or simply no callbacks.
''' </summary>
Module SelectorInstanceUtil
    ''' <summary>
    ''' Loads geometry in two separate attempts, first without a document and then against the
    ''' active document if there is one. Each attempt swallows its own exceptions, so a failure in
    ''' the first does not stop the second; Nothing is ignored.
    ''' </summary>
    Friend Sub EnsureInstanceLoaded(ByVal ghInst As Grasshopper.Kernel.Types.GH_InstanceReference)
        If ghInst Is Nothing Then Exit Sub
        Try
            ghInst.LoadGeometry()
        Catch
        End Try
        Try
            Dim doc = Rhino.RhinoDoc.ActiveDoc
            If doc IsNot Nothing Then
                ghInst.LoadGeometry(doc)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns a duplicate of the loaded Value when there is one, so the caller owns the result.
    ''' Otherwise it builds a new reference from whatever definition id and transform can be found,
    ''' and returns Nothing when no id turns up.
    ''' </summary>
    Friend Function CreateInstanceReferenceGeometry(ByVal ghInst As Grasshopper.Kernel.Types.GH_InstanceReference) As Rhino.Geometry.InstanceReferenceGeometry
        If ghInst Is Nothing Then Return Nothing

        EnsureInstanceLoaded(ghInst)

        If ghInst.Value IsNot Nothing Then
            Return DirectCast(ghInst.Value.Duplicate(), Rhino.Geometry.InstanceReferenceGeometry)
        End If

        ' Identity is the default, so an instance whose ModelTransform is invalid or throws is
        ' still placed at the definition's own coordinates.
        Dim xf = Rhino.Geometry.Transform.Identity
        Try
            If ghInst.ModelTransform.IsValid Then xf = ghInst.ModelTransform
        Catch
        End Try

        Dim defId = Guid.Empty
        Try
            If ghInst.InstanceDefinition IsNot Nothing Then defId = ghInst.InstanceDefinition.Id.Value
        Catch
        End Try
        ' Only when the Grasshopper definition gave no id and the reference points to a document
        ' object does that Rhino instance object supply the id. Its transform, if valid, then
        ' replaces ModelTransform.
        If defId = Guid.Empty AndAlso ghInst.ReferenceID <> Guid.Empty Then
            Try
                Dim doc = Rhino.RhinoDoc.ActiveDoc
                If doc IsNot Nothing Then
                    Dim rhinoInst = TryCast(doc.Objects.FindId(ghInst.ReferenceID), Rhino.DocObjects.InstanceObject)
                    If rhinoInst IsNot Nothing Then
                        If rhinoInst.InstanceDefinition IsNot Nothing Then
                            defId = rhinoInst.InstanceDefinition.Id
                        End If
                        If rhinoInst.InstanceXform.IsValid Then xf = rhinoInst.InstanceXform
                    End If
                End If
            Catch
            End Try
        End If

        ' An instance that has neither a definition nor a resolvable document object ends here as
        ' Nothing, rather than as a reference to an empty id.
        If defId = Guid.Empty Then Return Nothing

        Return New Rhino.Geometry.InstanceReferenceGeometry(defId, xf)
    End Function

    ''' <summary>
    ''' Falls back in this order: the union of world pieces, the box of iref, ghInst.Boundingbox,
    ''' then the ghInst box under identity. Unset is returned only when all four are invalid.
    ''' </summary>
    Friend Function GetInstanceWorldBoundingBox(ByVal iref As Rhino.Geometry.InstanceReferenceGeometry, ByVal ghInst As Grasshopper.Kernel.Types.GH_InstanceReference) As Rhino.Geometry.BoundingBox
        Dim bbox As Rhino.Geometry.BoundingBox = Rhino.Geometry.BoundingBox.Empty
        ' The lambda writes to the captured local, so unions add up across pieces. Starting from
        ' Empty, the first valid union leaves bbox equal to that piece's box.
        ForEachWorldPiece(iref, ghInst, Sub(piece)
                                            If piece Is Nothing Then Exit Sub
                                            Try
                                                ' Pieces arrive already in world space, so the
                                                ' accurate box needs no further transform.
                                                Dim pieceBBox = piece.GetBoundingBox(True)
                                                If pieceBBox.IsValid Then bbox.Union(pieceBBox)
                                            Catch
                                            End Try
                                        End Sub)

        If bbox.IsValid Then Return bbox

        If iref IsNot Nothing Then
            Try
                bbox = iref.GetBoundingBox(True)
                If bbox.IsValid Then Return bbox
            Catch
            End Try
        End If

        If ghInst IsNot Nothing Then
            Try
                bbox = ghInst.Boundingbox
                If bbox.IsValid Then Return bbox
            Catch
            End Try
            Try
                bbox = ghInst.GetBoundingBox(Rhino.Geometry.Transform.Identity)
                If bbox.IsValid Then Return bbox
            Catch
            End Try
        End If

        Return Rhino.Geometry.BoundingBox.Unset
    End Function

    ''' <summary>
    ''' Order of precedence is the loaded Value's Xform, then iref.Xform, then ModelTransform, then
    ''' Identity. Any invalid candidate is skipped; only the ModelTransform read is guarded against
    ''' exceptions.
    ''' </summary>
    Friend Function InstanceTransform(ByVal iref As Rhino.Geometry.InstanceReferenceGeometry, ByVal ghInst As Grasshopper.Kernel.Types.GH_InstanceReference) As Rhino.Geometry.Transform
        If ghInst IsNot Nothing AndAlso ghInst.Value IsNot Nothing Then
            If ghInst.Value.Xform.IsValid Then Return ghInst.Value.Xform
        End If
        If iref IsNot Nothing AndAlso iref.Xform.IsValid Then Return iref.Xform

        Try
            If ghInst IsNot Nothing Then
                If ghInst.ModelTransform.IsValid Then Return ghInst.ModelTransform
            End If
        Catch
        End Try

        Return Rhino.Geometry.Transform.Identity
    End Function

    ''' <summary>
    ''' A Nothing action does nothing. Sources are tried in order and the first that is used ends
    ''' the walk, so pieces from different sources are never mixed.
    ''' </summary>
    Friend Sub ForEachWorldPiece(ByVal iref As Rhino.Geometry.InstanceReferenceGeometry, ByVal ghInst As Grasshopper.Kernel.Types.GH_InstanceReference, ByVal action As Action(Of Rhino.Geometry.GeometryBase))
        If action Is Nothing Then Exit Sub

        EnsureInstanceLoaded(ghInst)

        Dim parentXform = InstanceTransform(iref, ghInst)
        Dim modelDef As Grasshopper.Rhinoceros.Model.ModelInstanceDefinition = Nothing
        If ghInst IsNot Nothing Then modelDef = ghInst.InstanceDefinition

        If modelDef IsNot Nothing Then
            Dim doc = Rhino.RhinoDoc.ActiveDoc
            If doc IsNot Nothing Then
                Try
                    ' The document's definition takes priority. If this lookup throws, for example
                    ' on reading Id.Value, control falls through to the model definition.
                    Dim rhinoIdef = doc.InstanceDefinitions.FindId(modelDef.Id.Value)
                    If rhinoIdef IsNot Nothing Then
                        TraverseRhinoDefinition(rhinoIdef, parentXform, action)
                        Exit Sub
                    End If
                Catch
                End Try
            End If

            ' TraverseModelDefinition returns False only for a missing or empty definition, which
            ' lets the fallback below run. It returns True even when no piece was produced.
            If TraverseModelDefinition(modelDef, parentXform, action) Then Exit Sub
        End If

        Dim fallback As Rhino.DocObjects.InstanceDefinition = ResolveRhinoInstanceDefinition(iref, ghInst)
        If fallback IsNot Nothing Then
            TraverseRhinoDefinition(fallback, parentXform, action)
        End If
    End Sub

    ''' <summary>
    ''' Looks first at the definition of the document object the reference points to, then looks up
    ''' iref.ParentIdefId. Nothing is returned when there is no active document, when neither lookup
    ''' finds a definition, or when either one throws.
    ''' </summary>
    Private Function ResolveRhinoInstanceDefinition(ByVal iref As Rhino.Geometry.InstanceReferenceGeometry, ByVal ghInst As Grasshopper.Kernel.Types.GH_InstanceReference) As Rhino.DocObjects.InstanceDefinition
        Try
            Dim doc = Rhino.RhinoDoc.ActiveDoc
            If doc Is Nothing Then Return Nothing

            If ghInst IsNot Nothing AndAlso ghInst.ReferenceID <> Guid.Empty Then
                Dim rhinoObj = TryCast(doc.Objects.FindId(ghInst.ReferenceID), Rhino.DocObjects.InstanceObject)
                If rhinoObj IsNot Nothing AndAlso rhinoObj.InstanceDefinition IsNot Nothing Then
                    Return rhinoObj.InstanceDefinition
                End If
            End If

            If iref IsNot Nothing Then
                Dim rhinoIdef = doc.InstanceDefinitions.FindId(iref.ParentIdefId)
                If rhinoIdef IsNot Nothing Then Return rhinoIdef
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Recurses into nested instances, building transforms as parentXform * InstanceXform so the
    ''' child placement is applied first. For example, a child shifted 10 in X inside a parent
    ''' shifted 5 in X yields pieces shifted 15.
    ''' </summary>
    Private Sub TraverseRhinoDefinition(ByVal idef As Rhino.DocObjects.InstanceDefinition, ByVal parentXform As Rhino.Geometry.Transform, ByVal action As Action(Of Rhino.Geometry.GeometryBase))
        If idef Is Nothing Then Exit Sub

        Dim childObjects = idef.GetObjects()
        For Each rhinoObj In childObjects
            Dim rhinoInst = TryCast(rhinoObj, Rhino.DocObjects.InstanceObject)
            If rhinoInst IsNot Nothing Then
                ' Recursion depth follows the nesting depth of the definitions; a Nothing child
                ' definition simply returns.
                Dim childXform = parentXform * rhinoInst.InstanceXform
                TraverseRhinoDefinition(rhinoInst.InstanceDefinition, childXform, action)
                Continue For
            End If

            ' The document geometry is duplicated so the transform never alters it. The duplicate
            ' is disposed even if the callback throws, and that exception still propagates.
            If rhinoObj.Geometry IsNot Nothing Then
                Dim geoDup = rhinoObj.Geometry.Duplicate()
                If geoDup IsNot Nothing Then
                    geoDup.Transform(parentXform)
                    Try
                        action(geoDup)
                    Finally
                        geoDup.Dispose()
                    End Try
                End If
                Continue For
            End If

            ' Objects without Geometry fall back to their render meshes. Here exceptions from
            ' conversion or from the callback are swallowed, unlike in the branch above.
            Try
                Dim meshes = rhinoObj.GetMeshes(Rhino.Geometry.MeshType.Render)
                If meshes IsNot Nothing Then
                    For Each convertedMesh In meshes
                        If convertedMesh Is Nothing Then Continue For
                        Dim meshDup = convertedMesh.DuplicateMesh()
                        meshDup.Transform(parentXform)
                        Try
                            action(meshDup)
                        Finally
                            meshDup.Dispose()
                        End Try
                    Next
                End If
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Each nested model definition is walked with the composed transform. A child reference
    ''' without a definition is resolved through ForEachWorldPiece instead.
    ''' </summary>
    Private Function TraverseModelDefinition(ByVal modelDef As Grasshopper.Rhinoceros.Model.ModelInstanceDefinition, ByVal parentXform As Rhino.Geometry.Transform, ByVal action As Action(Of Rhino.Geometry.GeometryBase)) As Boolean
        If modelDef Is Nothing OrElse modelDef.Objects Is Nothing OrElse modelDef.Objects.Count = 0 Then Return False
        For Each modelObj In modelDef.Objects
            If modelObj Is Nothing Then Continue For

            If modelObj.ObjectType = Rhino.DocObjects.ObjectType.InstanceReference Then
                Dim instRef = TryGetInstanceReferenceFromModelObject(modelObj)
                If instRef IsNot Nothing Then
                    EnsureInstanceLoaded(instRef)
                    ' When the child's own transform is missing or invalid, the child inherits the
                    ' parent transform unchanged.
                    Dim childXform = parentXform
                    If instRef.Value IsNot Nothing Then
                        If instRef.Value.Xform.IsValid Then
                            childXform = parentXform * instRef.Value.Xform
                        End If
                    End If

                    If instRef.InstanceDefinition IsNot Nothing Then
                        TraverseModelDefinition(instRef.InstanceDefinition, childXform, action)
                    Else
                        ' The child places its pieces by its own transform; the parent's is applied after.
                        ForEachWorldPiece(instRef.Value, instRef, Sub(piece)
                                                                      piece.Transform(parentXform)
                                                                      action(piece)
                                                                  End Sub)
                    End If
                End If
            Else
                ' Objects that are not instance references are converted into geometry directly.
                ForEachModelObjectGeometry(modelObj, parentXform, action)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Relies on the primary GH_Convert conversion and returns Nothing when it fails, returns no
    ''' value, or throws.
    ''' </summary>
    Private Function TryGetInstanceReferenceFromModelObject(ByVal mo As Grasshopper.Rhinoceros.Model.ModelObject) As Grasshopper.Kernel.Types.GH_InstanceReference
        If mo Is Nothing Then Return Nothing
        Try
            Dim instRef As Grasshopper.Kernel.Types.GH_InstanceReference = Nothing
            If Grasshopper.Kernel.GH_Convert.ToGHInstanceReference_Primary(mo, instRef) AndAlso instRef IsNot Nothing Then
                Return instRef
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Tries three stages in turn: direct geometry conversion, conversion through geometric goo,
    ''' and finally a box brep built from the object's bounding box. produced is set only after the
    ''' callback returns, so if the callback throws, the next stage runs and may call it again for
    ''' the same object.
    ''' </summary>
    Private Sub ForEachModelObjectGeometry(ByVal mo As Grasshopper.Rhinoceros.Model.ModelObject, ByVal xform As Rhino.Geometry.Transform, ByVal action As Action(Of Rhino.Geometry.GeometryBase))
        If mo Is Nothing Then Exit Sub

        Dim produced As Boolean = False

        Try
            Dim geomBase = Grasshopper.Kernel.GH_Convert.ToGeometryBase(mo)
            If geomBase IsNot Nothing Then
                Dim geoDup = geomBase.Duplicate()
                geoDup.Transform(xform)
                Try
                    action(geoDup)
                    produced = True
                Finally
                    geoDup.Dispose()
                End Try
            End If
        Catch
        End Try

        If Not produced Then
            Try
                Dim goo = Grasshopper.Kernel.GH_Convert.ToGeometricGoo(mo)
                If goo IsNot Nothing Then
                    Dim geomBase = Grasshopper.Kernel.GH_Convert.ToGeometryBase(goo)
                    If geomBase IsNot Nothing Then
                        Dim geoDup = geomBase.Duplicate()
                        geoDup.Transform(xform)
                        Try
                            action(geoDup)
                            produced = True
                        Finally
                            geoDup.Dispose()
                        End Try
                    End If
                End If
            Catch
            End Try
        End If

        If Not produced Then
            Try
                Dim bbox = mo.GetBoundingBox(Rhino.Geometry.Transform.Identity)
                If bbox.IsValid Then
                    Dim brep = Rhino.Geometry.Brep.CreateFromBox(bbox)
                    If brep IsNot Nothing Then
                        brep.Transform(xform)
                        Try
                            action(brep)
                        Finally
                            brep.Dispose()
                        End Try
                    End If
                End If
            Catch
            End Try
        End If
    End Sub
End Module
