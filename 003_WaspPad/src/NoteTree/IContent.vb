Option Strict On
Option Explicit On

Imports WaspPad.general
Imports WaspPad.NodeView

Namespace NoteTree
  Enum EInsertionType
    [Char]
    Block
  End Enum

  Enum EInsertionPermission
    None
    InsertContBefore
    InsertContAfter
    Split
    GoAhead
  End Enum

  ''' <summary>
  ''' Note content, used both as a whole and as a linear run of atoms through p_exactLen and the
  ''' Linear members.
  ''' </summary>
  Interface IContent
#Region "Io"
    Sub WriteToBw_io(ByVal w As CWriter)
    Sub ReadFromBr(ByVal r As CReader)
#End Region
#Region "Layout"
    Sub AddBlocks(ByVal ri As CRecacheInfo, _
                  ByVal aba As CAddBlockArgs, _
                  ByRef scdLeft As Double)
#End Region
#Region "Carret"
    ReadOnly Property p_exactLen() As Integer
#End Region
    ReadOnly Property p_ContentType() As EContentType
#Region "Linear"
    'Linear access to content atoms
    Sub InsertObject(ByVal exactAt As Integer, ByVal value As Object)
    ''' <summary>
    ''' The EDeleteContent result tells the caller whether the delete took place.
    ''' </summary>
    Function DeleteObject(ByVal exactAt As Integer) As EDeleteContent
    ReadOnly Property p_iObjectCount() As Integer
    Function GetObject(ByVal ObjectIndex As Integer) As Object
#End Region
#Region "Working with Content"
    Function Copy(Optional ByVal ceFrom As Integer = 0, Optional ByVal ceTo As Integer = -1) As IContent
    ''' <summary>
    ''' Although it has the p_ prefix, this is a function, so callers invoke it rather than read it
    ''' as a property.
    ''' </summary>
    Function p_bIsEmpty() As Boolean

    ' This function was introduced to get the content as plan, unformated text
    ' it can be used for example for the notifier buble.
    Function GetPlainTextVersion() As String
    Function GetPlainTextVersionCE() As String
#End Region
#Region "Mouse"
    ' Some objects are clickable (Clips) and can handle MouseDown events.
    'Returns True if the event is accepted
    Function ProcessMouseDown(ByVal noteContainer As CNote, ByVal MouseArgs As CMouseArgs) As Boolean
#End Region
#Region "user Restritctions"
    ''' <summary>
    ''' The caller asks before inserting at eAt. The answer can ask for new content before or after
    ''' this one, ask for a split, or let the insertion go ahead.
    ''' </summary>
    Function InsertionPermission(ByVal eAt As Integer, ByVal InsertionType As EInsertionType) As EInsertionPermission
#End Region
#Region "Optional Interfaces"
    ReadOnly Property p_bPropertiesAvailable() As Boolean
    Sub ServiceUserPropertyEditRequest(ByVal treeEdit As CTree)

    ''' <summary>
    ''' The caller supplies the Collection, and the implementation puts its ids into it.
    ''' </summary>
    Overloads Sub GetListOfSubStreamIds(ByVal zIds As Collection)
#End Region
  End Interface
End Namespace
