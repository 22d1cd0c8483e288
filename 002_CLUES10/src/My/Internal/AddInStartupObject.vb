Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Desktop.AddIns

Namespace My.Internal
''' <summary>
''' The host creates this entry point. The first instance to initialize becomes the shared manager
''' that holds every hook.
''' </summary>
<StartupObjectAttribute(), _
 DebuggerNonUserCodeAttribute()> _
Public Class AddInStartupObject
  Inherits AddInEntryPoint

  Private m_addinHooks As List(Of Object)
  Private Shared _sAddInHostManager As AddInStartupObject


  ''' <summary>
  ''' Initializes the critical add-in state that is required by the add-in.
  ''' </summary>
  ''' <param name="hook">The obj.</param>
  ''' <returns>true if successfully initialized.</returns>
  ''' <remarks>IAddIn.Init implementation</remarks>
  <EditorBrowsable(EditorBrowsableState.Advanced)> _
  Protected Overrides Function Initialize(ByVal hook As Object) As Boolean
    'Initialize on the first AddIn loaded in the AddIn Host
    Dim initFirstTime As Boolean = _sAddInHostManager Is Nothing
    ' Only the first instance becomes the manager and returns True. Later instances add their hook
    ' to the manager's list and return False.
    If initFirstTime Then
      _sAddInHostManager = Me
      m_addinHooks = New List(Of Object)
      m_addinHooks.Add(hook)
    Else
      ' Skips a hook already in the list, so each hook object is stored once.
      Dim hookExists As Boolean = _sAddInHostManager.m_addinHooks.Contains(hook)
      If Not hookExists Then
        _sAddInHostManager.m_addinHooks.Add(hook)
      End If
    End If

    Return initFirstTime
  End Function

  ''' <summary>
  ''' Performs any shutdown for the add-in when the AddInHost shuts down.
  ''' </summary>
  ''' <remarks>Call managers shutdown from this method.</remarks>
  <EditorBrowsable(EditorBrowsableState.Advanced)> _
  Protected Overrides Sub Shutdown()
    ' After this, GetHook and GetThis return Nothing, and the next Initialize starts again as the
    ' first.
    _sAddInHostManager = Nothing
    m_addinHooks = Nothing
  End Sub

  ''' <summary>
  ''' Extracts the specified hook and attaches this object to the hook type, i.e. AddInHostManager.
  ''' </summary>
  ''' <typeparam name="T">Hook Type parameter (e.g. ESRI.ArcGIS.Framework.IApplication)</typeparam>
  ''' <returns>The object type of the parameter (e.g. IApplication for ArcMap, ArcCatalog, etc.).</returns>
  ''' <remarks>Typically objects are the application (depending on the type of add-in).</remarks>
  <EditorBrowsable(EditorBrowsableState.Advanced)> _
  Friend Shared Function GetHook(Of T As Class)() As T
    If _sAddInHostManager IsNot Nothing Then
      ' Returns the first hook of type T in the order added, so order decides the result when
      ' several hooks implement T.
      For Each obj As Object In _sAddInHostManager.m_addinHooks
        If TypeOf obj Is T Then
          Return DirectCast(obj, T)
        End If
      Next
    End If
    ' Nothing before the first Initialize, after Shutdown, or when no hook is a T.
    Return Nothing
  End Function

  '''<summary>
  '''Gets a reference to the current Addin host
  '''</summary>
  '''<returns>IApplication reference</returns>
  Public Shared Function GetThis() As AddInStartupObject
    Return _sAddInHostManager
  End Function

End Class
End Namespace
