Imports Grasshopper
Imports Grasshopper.Kernel
Imports Rhino

''' <summary>
''' Which Rhino document a Clipping Box previews into, whether that preview is live, and redraws.
''' </summary>
Friend Module ViewportPreview

    ''' <summary>Grasshopper documents already hooked, so each is hooked once.</summary>
    Private ReadOnly HookedDocuments As New HashSet(Of GH_Document)()

    ''' <summary>
    ''' Hooks the document once, so switching it on or off re-syncs the interaction of its Clipping
    ''' Boxes.
    ''' </summary>
    Friend Sub EnsureGrasshopperDocumentHooks(document As GH_Document)
        If document Is Nothing OrElse Not HookedDocuments.Add(document) Then Return
        AddHandler document.EnabledChanged, AddressOf OnDocumentEnabledChanged
    End Sub

    Private Sub OnDocumentEnabledChanged(sender As Object, e As EventArgs)
        Dim document = TryCast(sender, GH_Document)
        If document Is Nothing Then Return
        For Each obj In document.Objects.ToList()
            Dim comp = TryCast(obj, ClippingBoxComp)
            If comp IsNot Nothing Then comp.SyncInteraction()
        Next
    End Sub

    Friend Sub RedrawAllOpenRhinoDocuments()
        For Each doc In RhinoDoc.OpenDocuments()
            doc.Views.Redraw()
        Next
    End Sub

    ''' <summary>The preview document, else the Grasshopper document's, else the active one.</summary>
    Private Function LinkedRhinoDocument(comp As ClippingBoxComp) As RhinoDoc
        If comp.PreviewRhinoDoc IsNot Nothing Then Return comp.PreviewRhinoDoc
        Dim ghDoc = comp.OnPingDocument()
        If ghDoc IsNot Nothing AndAlso ghDoc.RhinoDocument IsNot Nothing Then Return ghDoc.RhinoDocument
        Return RhinoDoc.ActiveDoc
    End Function

    Friend Function IsLinkedRhinoDocumentActive(comp As ClippingBoxComp) As Boolean
        If comp Is Nothing Then Return False
        Dim doc = LinkedRhinoDocument(comp)
        Return doc IsNot Nothing AndAlso ReferenceEquals(doc, RhinoDoc.ActiveDoc)
    End Function

    ''' <summary>Previewed means placed in a document and not hidden.</summary>
    Friend Function IsEffectivelyPreviewed(comp As ClippingBoxComp) As Boolean
        Return comp IsNot Nothing AndAlso Not comp.Hidden AndAlso comp.OnPingDocument() IsNot Nothing
    End Function

    Friend Function IsActiveGrasshopperCanvasDocument(ghDoc As GH_Document) As Boolean
        Dim canvas = Instances.ActiveCanvas
        Return ghDoc IsNot Nothing AndAlso canvas IsNot Nothing AndAlso ReferenceEquals(canvas.Document, ghDoc)
    End Function

    ''' <summary>Links a placed component that has no preview document yet to the document it previews into.</summary>
    Friend Sub EnsurePreviewRhinoDoc(comp As ClippingBoxComp)
        If comp Is Nothing OrElse comp.PreviewRhinoDoc IsNot Nothing OrElse comp.OnPingDocument() Is Nothing Then Return
        Dim doc = LinkedRhinoDocument(comp)
        If doc IsNot Nothing Then comp.SetPreviewRhinoDoc(doc)
    End Sub

    Friend Sub TryRedrawLinkedOrActiveDoc(comp As ClippingBoxComp)
        If comp Is Nothing Then Return
        Dim doc = LinkedRhinoDocument(comp)
        If doc IsNot Nothing Then doc.Views.Redraw()
    End Sub

End Module
