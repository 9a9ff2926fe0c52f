' Contract for one laid-out piece of note content. A block draws itself, reports its width,
' height, line height and line position, and names the IContent it is bound to. Render takes the
' drawing point ByRef, so an implementation can move it on for the next block.
Option Strict On
Option Explicit On

Imports WaspPad.general
Imports WaspPad.NoteTree

Namespace NodeView
  Interface IBlock
#Region "Render"
    Sub Render(ByVal friFace As CFaceRenderInfo, _
               ByVal scsRectFace As Rectangle, ByRef scsPtAt As Point)
#End Region
#Region "Layout"
    ReadOnly Property p_bIsFirstOnLine() As Boolean
    Property p_bIsLastOnLine() As Boolean
    ReadOnly Property p_scWidth() As Integer
    ''' <summary>
    ''' Maps a screen offset in the block to an exact content offset, while GetScOffsetFromBe maps
    ''' the other way; both take a Graphics and an ERenderDest.
    ''' </summary>
    Function GetBeFromScOffset(ByVal g As Graphics, _
                               ByVal scAt As Integer, _
                               ByVal RenderDest As ERenderDest) As Integer
    ReadOnly Property p_exactLen() As Integer
    Function GetScOffsetFromBe(ByVal g As Graphics, _
                                   ByVal exactAt As Integer, _
                                   ByVal RenderDest As ERenderDest) As Integer
    ReadOnly Property p_bChopped() As Boolean
    ReadOnly Property p_contentBound() As IContent
    Property p_scLineHeight() As Integer
    ReadOnly Property p_scHeight() As Integer
#End Region
#Region "User Input"
    ''' <summary>
    ''' Mouse-down returns an IMouseCaptor, the type that handles mouse moves and button release.
    ''' </summary>
    Function OnMouseDown( _
           ByVal e As MouseEventArgs, _
           ByVal MouseArgs As CMouseArgs) As IMouseCaptor
    Function OnDblClick(ByVal MouseArgs As CMouseArgs) As Boolean
    Default ReadOnly Property p_MouseOverCursor(ByVal scsBlockRect As Rectangle, ByVal scAt As Point) As Cursor
#End Region
#Region "Debug"
    Sub CheckIntegrity()
#End Region
  End Interface
End Namespace
