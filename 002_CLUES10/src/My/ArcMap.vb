' Finds the host application among the hooks registered with the add-in startup object. It then
' exposes the document, application interfaces, window manager, document events and editor, all
' derived from it. Only the application is cached, in s_app. Every other property recomputes its
' value from Application on each access. If no IMxApplication hook exists, the lookup falls back
' to the Parent of an IEditor hook.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor

Namespace My
Module ArcMap
  Private s_app As IApplication
  Private s_docEvent As IDocumentEvents_Event

  Public ReadOnly Property Application() As IApplication
    Get
      ' A failed lookup leaves s_app as Nothing, so the lookup is repeated on the next call until
      ' it succeeds.
      If s_app Is Nothing Then
        s_app = TryCast(My.Internal.AddInStartupObject.GetHook(Of ESRI.ArcGIS.ArcMapUI.IMxApplication)(), IApplication)
        If s_app Is Nothing Then
          Dim pEditor As ESRI.ArcGIS.Editor.IEditor = _
              My.Internal.AddInStartupObject.GetHook(Of ESRI.ArcGIS.Editor.IEditor)()
          If pEditor IsNot Nothing Then s_app = pEditor.Parent
        End If
      End If
      Return s_app
    End Get
  End Property

  Public ReadOnly Property Document() As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Get
      ' Returns Nothing when there is no application or when its document is not an IMxDocument.
      Return If(Application IsNot Nothing, TryCast(Application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument), Nothing)
    End Get
  End Property

  Public ReadOnly Property ThisApplication() As ESRI.ArcGIS.ArcMapUI.IMxApplication
    Get
      Return TryCast(Application, ESRI.ArcGIS.ArcMapUI.IMxApplication)
    End Get
  End Property

  Public ReadOnly Property DockableWindowManager() As IDockableWindowManager
    Get
      Return TryCast(Application, ESRI.ArcGIS.Framework.IDockableWindowManager)
    End Get
  End Property

  Public ReadOnly Property Events() As ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event
    Get
      ' The field is overwritten on every read, so it always reflects the current document.
      s_docEvent = TryCast(Document, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event)
      Return s_docEvent
    End Get
  End Property

  Public ReadOnly Property Editor() As ESRI.ArcGIS.Editor.IEditor

    Get
      Dim uid As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass()
      ' The editor extension is found by its ProgID instead of a typed hook.
      uid.Value = "esriEditor.Editor"
      Return TryCast(Application.FindExtensionByCLSID(uid), ESRI.ArcGIS.Editor.IEditor)
    End Get
  End Property

End Module
End Namespace
