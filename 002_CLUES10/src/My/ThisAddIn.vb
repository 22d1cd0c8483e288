' Holds fixed descriptive metadata for the add-in and the string identifiers of its commands and
' tools. It also provides a helper that wraps any identifier string in a UID, which is the form
' the ArcGIS framework uses for lookups. None of the values are computed at run time.
Option Strict On
Option Explicit On

Imports ESRI.ArcGIS.Desktop.AddIns
Imports ESRI.ArcGIS.esriSystem

Namespace My
Module ThisAddIn

  ''' <summary>
  ''' Every metadata property returns a literal, so repeated reads always give the same string.
  ''' </summary>
  Friend ReadOnly Property Name As [String]
    Get
      Return "CLUES10.6"
    End Get
  End Property

  Friend ReadOnly Property AddInID As [String]
    Get
      ' Braced GUID text, which ToUID can turn into a UID.
      Return "{b02f5a10-66d7-45cd-993a-24f8c04270b4}"
    End Get
  End Property

  Friend ReadOnly Property Company As [String]
    Get
      Return "DALVENO"
    End Get
  End Property

  Friend ReadOnly Property Version As [String]
    Get
      Return "6.0"
    End Get
  End Property

  Friend ReadOnly Property Description As [String]
    Get
      Return "Clues 10.6 addin for ArcGis10.6"
    End Get
  End Property

  Friend ReadOnly Property Author As [String]
    Get
      Return "Jane Doe"
    End Get
  End Property

  Friend ReadOnly Property [Date] As [String]
    Get
      Return "26/04/2018"
    End Get
  End Property



  ''' <summary>
  ''' Creates a new UID on each call and sets its Value to the given string without altering it. For
  ''' example, ToUID(IDs.Addin_Select) yields a UID for the click tool defined in Addin_Select.
  ''' </summary>
  Friend Function ToUID(ByVal id As [String]) As UID
    Dim uid As New UIDClass
    uid.Value = id
    Return uid
  End Function

  ''' <summary>
  ''' Each identifier is the same fixed prefix followed by the property's own name. For example,
  ''' Addin_Select returns that prefix plus "Addin_Select".
  ''' </summary>
  Friend Class IDs
    Friend Shared ReadOnly Property Clues10 As String
      Get
        Return "DALVENO_CLUES10_Clues10"
      End Get
    End Property
    ''' <summary>
    ''' Identifier of the map-click tool class Addin_Select, which converts clicks to map points.
    ''' </summary>
    Friend Shared ReadOnly Property Addin_Select As String
      Get
        Return "DALVENO_CLUES10_Addin_Select"
      End Get
    End Property

    Friend Shared ReadOnly Property MyTesttool2 As String
      Get
        Return "DALVENO_CLUES10_MyTesttool2"
      End Get
    End Property

    Friend Shared ReadOnly Property Addin_clrSelect As String
      Get
        Return "DALVENO_CLUES10_Addin_clrSelect"
      End Get
    End Property

    Friend Shared ReadOnly Property Addin_setBar2 As String
      Get
        Return "DALVENO_CLUES10_Addin_setBar2"
      End Get
    End Property

    Friend Shared ReadOnly Property Addin_clrBar As String
      Get
        Return "DALVENO_CLUES10_Addin_clrBar"
      End Get
    End Property

    Friend Shared ReadOnly Property Addin_polySelect As String
      Get
        Return "DALVENO_CLUES10_Addin_polySelect"
      End Get
    End Property

    Friend Shared ReadOnly Property ArcGISAddin1 As String
      Get
        Return "DALVENO_CLUES10_ArcGISAddin1"
      End Get
    End Property

    Friend Shared ReadOnly Property Addin_identify As String
      Get
        Return "DALVENO_CLUES10_Addin_identify"
      End Get
    End Property

    Friend Shared ReadOnly Property Addin_draw As String
      Get
        ' This is the last identifier, and its value follows the same prefix-plus-name pattern as
        ' the others.
        Return "DALVENO_CLUES10_Addin_draw"
      End Get
    End Property

  End Class

End Module
End Namespace
