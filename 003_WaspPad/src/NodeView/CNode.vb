' Lays out one note of a tree view and answers every geometric question about it. The note's
' contents are turned into a flat list of blocks in column 0 of m_zCellBlocks, and the node caches
' its top, left indent, header height, width and scale. From these it converts between byte (be),
' offset (oe) and content (ce) positions, caret points, hit tests and screen rectangles. The
' owning CTree supplies page widths, the data offset, measuring graphics and invalidation, while
' child nodes live in m_RackOfNodes and are laid out, rendered and resized through it.
' EnsureInterfacePrecalcs or EnsureHeadInterfaceSizePrecalcs must run before the caret, hit and
' render methods, because those all walk the block list and the cached top. Expansion is read from
' the bound note's flag together with this node's forced-expansion flag.
Imports System.Collections.ObjectModel
Imports System.Drawing.Drawing2D
Imports WaspPad.NoteTree
Imports WaspPad.General
Imports SubStreams
Imports WaspPad.Management

Namespace NodeView
''' <summary>
''' The node acts as a container for its child rack through INodelistContainer, which the rack calls
''' back for adds, removals, resizes and scale. It serialises itself through ISerializable by
''' writing a binary record of the whole subtree.
''' </summary>
Friend Class CNode
  Implements INodelistContainer, System.Runtime.Serialization.ISerializable

  ''' <summary>
  ''' Per-node image cache keyed by the image id as a string. It stays Nothing until the first
  ''' AddImgToCache call creates it.
  ''' </summary>
  Private m_zImages As Collection


#Region "Childs"
  ''' <summary>
  ''' Child nodes. Init creates this rack from the constructor, so it exists from construction on;
  ''' collapsing the node clears it rather than replacing it.
  ''' </summary>
  Private m_RackOfNodes As CRackOfNodes
#End Region

  '#############
  '##
  '##  Parent
  '##

  'this needs to be reduced to either the tree or another node
  Private m_nodeParent As CNode

  'this needs to be reduced to either the tree or another node
  Private m_treeParent As CTree


  '############
  '##
  '###   CONTENT LINK
  '##
  'used by content to contact me or to nav from me
  Private m_NodeFlags As ENodeFlags
  ''' <summary>
  ''' The note this node displays. It supplies the key, the contents that produce the blocks, the
  ''' child notes and the stored expansion flag. Most members dereference it without checking for
  ''' Nothing.
  ''' </summary>
  Friend m_noteBoundTo As WaspPad.NoteTree.CNote

  'Line by line cache; column 0 holds no blocks until the node is laid out
  Friend m_zCellBlocks As New Collection(Of CCellBlock) From {New CCellBlock}

  'Geometrical interval cache
  Private m_scHeadHeight As Integer = 0
  ''' <summary>
  ''' Face width used by the last header layout; Render uses it as the width of the header face box.
  ''' </summary>
  Private m_scWidth As Integer = 0
  ''' <summary>
  ''' Left indent in data space, set by EnsureInterfacePrecalcs. Every rectangle, caret point and
  ''' face position is measured from it.
  ''' </summary>
  Private m_scdLeft As Integer
  ''' <summary>
  ''' Top of the header in data space. It is set by EnsureInterfacePrecalcs or SetNewDataTop and is
  ''' the origin for all line and hit calculations.
  ''' </summary>
  Private m_scdTop As Integer
  ''' <summary>
  ''' Total exact length of the face from the last layout, forced to at least 1 afterwards. Before
  ''' any layout it is 0, so p_beFaceLast gives -1 while p_beLast gives 0.
  ''' </summary>
  Private m_exactFaceLen As Integer = 0
  ''' <summary>
  ''' Scale index from the last precalc. It selects the font behind m_scFontHeight and the small
  ''' expander geometry.
  ''' </summary>
  Private m_iNetScale As Integer = 0

  ''' <summary>
  ''' Consistency check that halts into the debugger with Stop instead of throwing. It stops if the
  ''' node is bound to a different note, if a block's content is not one of the note's contents, or
  ''' if the number of distinct contents referenced by blocks differs from the note's content count.
  ''' For example, a note with three contents whose blocks reference only two gives 2 &lt;&gt; 3 and
  ''' stops. When expanded it then checks the children against the child notes.
  ''' </summary>
  Public Sub CheckIntegrity(ByVal nt As CNote)
    '//verify that each block points to mother content
    If m_noteBoundTo IsNot nt Then
      Stop
    Else

      '// collate list of unique child contents
      Dim zContent As New Collection(Of IContent)
      ' Only column 0 holds the laid-out face blocks, so that is the list checked.
      For Each bk In Me(0)
        If Not nt.p_zContent.Contains(bk.p_contentBound) Then
          Stop
        End If
        ' Distinct contents are collected so their count can be compared with the note's content
        ' list below; a content that produced no blocks makes the counts differ.
        If Not zContent.Contains(bk.p_contentBound) Then
          zContent.Add(bk.p_contentBound)
        End If
        ' Each block also validates its own internal state.
        bk.CheckIntegrity()
      Next

      '/// verify that there is at least one content that does not have an invallid block
      If zContent.Count <> nt.p_zContent.Count Then
        Stop
        Exit Sub
      End If

      '// verify children
      If p_bIsExpanded Then
        Nodes.CheckIntegrity(m_noteBoundTo.Notes)
      End If
    End If
  End Sub


  '#############
  '##
  '##  Block list cache stuff
  '##
  Default Public Property m_zBlocks(ByVal iCol As Integer) As Collection(Of IBlock)
    Get
      ' Out-of-range columns read as Nothing. Code that uses Me(0) relies on the initialiser
      ' always creating column 0, so Me(0) exists even before layout.
      If iCol >= 0 And iCol < m_zCellBlocks.Count Then
        Return m_zCellBlocks(iCol).m_zBlocks
      Else
        Return Nothing
      End If
    End Get
    Set(ByVal value As Collection(Of IBlock))
      ' The setter grows the list with empty CCellBlocks until the column exists. Setting column 3
      ' on a list holding only column 0 first adds columns 1, 2 and 3.
      While iCol >= m_zCellBlocks.Count
        m_zCellBlocks.Add(New CCellBlock)
      End While
      m_zCellBlocks(iCol).m_zBlocks = value
    End Set
  End Property


#Region "image stuff"
  ''' <summary>
  ''' Cache-first lookup. On a miss the image is read through modGeneral.ReadImage from the temp
  ''' store or the stream and then cached. A failed read returns Nothing without caching anything,
  ''' so a later call tries the read again.
  ''' </summary>
  Public Function GetImageViaCache(ByVal id As Integer, ByVal msd As CMultiStream_Delaid, ByVal ts As CTempStore) As Image
    Dim imgCache As Image = GetImgFromCache(id)
    If imgCache Is Nothing Then
      'image is neither loaded direct from disk cache or snapshot
      imgCache = modGeneral.ReadImage(id, ts, msd)
      If imgCache Is Nothing Then Return Nothing
      AddImgToCache(imgCache, id)
    End If
    Return imgCache
  End Function

  ''' <summary>
  ''' The id string is the Collection key. Collection.Add throws on a duplicate key, so callers are
  ''' expected to look the id up first, as GetImageViaCache does.
  ''' </summary>
  Public Sub AddImgToCache(ByVal img As Image, ByVal id As Integer)
    If m_zImages Is Nothing Then
      m_zImages = New Collection
    End If
    m_zImages.Add(img, id.ToString)
  End Sub

  Public Function GetImgFromCache(ByVal id As Integer) As Image
    ' AndAlso keeps Contains from running before any image has been cached and the collection
    ' exists.
    If m_zImages IsNot Nothing AndAlso m_zImages.Contains(id.ToString) Then
      Return m_zImages.Item(id.ToString)
    Else
      Return Nothing
    End If
  End Function
#End Region

#Region "3 node trivilities node "

  ''' <summary>
  ''' Walks up the node-parent chain starting at the parent, comparing by reference. A node is
  ''' therefore not its own descendant, and a root-level node, which has no parent node, always
  ''' returns False.
  ''' </summary>
  Public Function IsDescendantOf(ByVal n As CNode) As Boolean
    'Declare locals
    Dim nd As CNode

    '// Check each parent in the rakeof nodes...
    'When parent node is found, exit
    nd = p_nodeParent
    While nd IsNot Nothing
      If nd Is n Then
        Return True
      End If
      nd = nd.p_nodeParent
    End While

    'Not found
    Return False
  End Function
#End Region

#Region "class properties"

  '/////////// fonts and scales
  Public ReadOnly Property m_scFontHeight() As Integer
    Get
      ' The font comes from the scale stored at the last precalc; before any precalc this uses
      ' scale 0.
      Return modScale.GetFont(m_iNetScale).m_iscFontHeight
    End Get
  End Property

  '///////// various dependant on above varibles
  Public ReadOnly Property p_scdHeaderBottom() As Integer
    Get
      ' The header bottom is where the child list begins. A top of 40 with a header height of 18
      ' gives 58, the value handed to the child rack as its top.
      Return m_scdTop + m_scHeadHeight
    End Get
  End Property

#End Region

  '###
  '###   !!!!! PROPOGATION OF CHANGES TO DOC INVALIDATE ALL EXISTING OBJECTS
  '###
  Public Sub ReformatHeader_PropogateResizes_AndInvalidate()
    '//initialise a stream (maybe ask parent for one )
    Dim old As Rectangle = p_scdRectHeaderLine
    ' A shared read stream on the tree's bound file lets the contents fetch their data while the
    ' header is laid out again. It is closed once propagation and invalidation are done.
    Dim msd As New CMultiStream_Delaid(m_treeParent.p_sBoundFile, IO.FileMode.Open, EFileShare.Read_Shared)

    'change the value
    EnsureHeadInterfaceSizePrecalcs(GetFaceWidthFromCachedValues, _
                                               New CRecacheInfo(Me, m_treeParent, msd, _
                                                                m_treeParent.m_RenderDest))

    'Test for change in height and propogate       
    If old <> p_scdRectHeaderLine Then
      ' Children are moved to the new header bottom before the parents are told, so the parents
      ' recompute from positions that are already correct.
      If p_bIsExpanded Then
        Nodes.SetNewDataTop(p_scdHeaderBottom)
      End If
      'tell your parents about it.
      PropogateVirticalResizeBackToRoot()
      ' A change in header size moves everything below it, so the whole tree is repainted.
      m_treeParent.Invalidate()
    Else
      ' Same header rectangle: only this node's own row needs repainting.
      InvalidateTotalLine()
    End If

    'dispose for stream
    msd.Close()
  End Sub



  ''' <summary>
  ''' Subtracts each block's length until the position fits. It compares with &lt;=, so a position
  ''' equal to a block's length stays in that block: with lengths 5 and 3, be 5 returns the first
  ''' block and be 6 becomes 1 in the second. Positions past the end return the last block, and an
  ''' empty list returns Nothing.
  ''' </summary>
  Public Function GetBlockFromBe(ByVal be As Integer) As IBlock
    If Me(0).Count = 0 Then
      Return Nothing
    End If
    Dim b As IBlock
    For Each b In Me(0)
      If be <= b.p_exactLen Then
        Return b
      Else
        be -= b.p_exactLen
      End If
    Next
    Return Me(0).Item(Me(0).Count - 1)
  End Function
#Region "state"

  '//////////////////////
  '///////////////////////// state

  '/////////// Forced expanded
  Property p_bForcedExpansion() As Boolean
    Get
      ' The forced-expansion bit is kept in m_NodeFlags next to the other flags; p_bIsExpanded ORs
      ' it with the note's own expansion flag.
      Return (m_NodeFlags And ENodeFlags.ForcedExpansion) <> 0
    End Get
    Set(ByVal value As Boolean)
      If value Then
        m_NodeFlags = m_NodeFlags Or ENodeFlags.ForcedExpansion
      Else
        m_NodeFlags = m_NodeFlags And Not (ENodeFlags.ForcedExpansion)
      End If

    End Set
  End Property

#End Region


#Region "node management"

  Friend Function GetLineFromScd(ByVal d As Integer, ByRef LineHitType As ELineHitType) As Integer
    'which editing line is this node represented by?
    d = d - m_scdTop
    If d < 0 Then
      LineHitType = ELineHitType.OffTop
      Return 0
    End If

    Dim iLine As Integer = 0
    Dim scLineHeight As Integer
    For Each b In Me(0)
      If b.p_bIsFirstOnLine Then
        scLineHeight = b.p_scLineHeight
      End If
      If d < scLineHeight Then
        LineHitType = ELineHitType.OnFace
        Return iLine
      End If
      If b.p_bIsLastOnLine Then
        d = d - b.p_scLineHeight
        iLine += 1
      End If
    Next

    ' Falling off the end leaves iLine equal to the line count, so it is pulled back to the last
    ' line and reported as OffBottom.
    If iLine > 0 Then
      iLine -= 1
    End If
    LineHitType = ELineHitType.OffBottom
    Return iLine
  End Function

  Friend Sub GetNextNodeLine(ByVal iLine As Integer, ByRef ndNext As CNode, ByRef iLineNext As Integer)
    Dim iLineMax As Integer

    iLineMax = GetNumberOfLines()
    If iLine >= iLineMax - 1 Then
      ndNext = p_nodeBelow
      iLineNext = 0
    Else
      ndNext = Me
      iLineNext = iLine + 1
    End If
  End Sub

  ''' <summary>
  ''' Returns only the bottom output of GetScdLineTop; the line top it computes is discarded.
  ''' </summary>
  Friend Function GetScdLineBot(ByVal iLine As Integer) As Integer
    Dim scdLineBot As Integer = 0
    GetScdLineTop(iLine, scdLineBot)
    Return scdLineBot
  End Function

  ''' <summary>
  ''' Adds up line heights, taking each from the line's first block, until the requested line is
  ''' reached, then returns its top and passes its bottom back through scdLineBot. An index past the
  ''' last line returns the y after all lines and leaves scdLineBot unchanged. With no blocks, the
  ''' top is the node top and the bottom is one font height lower.
  ''' </summary>
  Friend Function GetScdLineTop(ByVal iLine As Integer, _
                                Optional ByRef scdLineBot As Integer = Nothing _
                                ) As Integer
    Dim h As Integer = 0
    Dim scd As Integer = m_scdTop
    If Me(0).Count > 0 Then
      For Each bk In Me(0)
        If bk.p_bIsFirstOnLine Then
          h = bk.p_scLineHeight
        End If
        If iLine = 0 Then
          scdLineBot = scd + h
          Return scd
        Else
          If bk.p_bIsLastOnLine Then
            iLine -= 1
            scd += h
          End If
        End If
      Next
    Else
      scdLineBot = scd + m_scFontHeight
    End If
    Return scd
  End Function
#End Region

#Region "node"

  ''' <summary>
  ''' The copy is bound to the same note and gets the flags and a copy of the child rack. The block
  ''' cache, geometry and parent links are not carried over, so the copy must be attached and laid
  ''' out before use.
  ''' </summary>
  Public Function Copy() As CNode
    Dim Node As New CNode(Me.m_noteBoundTo)
    Node.m_NodeFlags = Me.m_NodeFlags
    Node.m_RackOfNodes.CopyFrom(Me.m_RackOfNodes)
    Return Node
  End Function
#End Region

#Region "caret traversals"

  Public ReadOnly Property p_scFontHeight() As Integer
    Get
      Return m_scFontHeight
    End Get
  End Property
  ''' <summary>
  ''' The face starts one font height right of the indent. That column holds the handle and
  ''' expander, matching the widths used by p_scdBigExpander and GetScdRectFace.
  ''' </summary>
  Public ReadOnly Property p_dFaceLeft() As Integer
    Get
      Return m_scdLeft + m_scFontHeight
    End Get
  End Property


  ' Relationship between the two coordinate systems
  '   BE = byte ( overlength ) coordinate
  '   OE = Offset ( overlength ) coordinate
  Public Function BeToOe(ByVal be As Integer) As Integer
    ' BE counts every block's full exactLen, while OE counts exactLen - 1 per block, so the end of
    ' one block and the start of the next share a single OE position. With lengths 4 and 3, be 3
    ' and be 4 both give oe 3, and be 6 gives 3 + 2 = 5.
    Dim r As Integer = 0

    For Each bk In Me(0)
      If be >= bk.p_exactLen Then
        be -= bk.p_exactLen
        r += bk.p_exactLen - 1
      ElseIf be = bk.p_exactLen - 1 Then
        be = 0
        r += bk.p_exactLen - 1
      Else
        r += be
        Exit For
      End If
    Next
    Return r
  End Function

  Public Enum EFavor
    Left
    Right
  End Enum

  ''' <summary>
  ''' Inverse of BeToOe. When oe falls exactly on a block's last position, Favor decides the side:
  ''' Left stays at the end of that block, Right steps to the start of the next one. With lengths 4
  ''' and 3, oe 3 gives be 3 for Left and 4 for Right, and oe 4 gives 4 + 1 = 5.
  ''' </summary>
  Public Function OeToBe(ByVal oe As Integer, ByVal Favor As EFavor) As Integer
    Dim r As Integer = 0
    Dim i As Integer = 0
    For Each bk In Me(0)
      If oe > bk.p_exactLen - 1 Then
        oe -= bk.p_exactLen - 1
        r += bk.p_exactLen
      ElseIf oe = bk.p_exactLen - 1 Then
        r += bk.p_exactLen - 1
        ' i counts blocks, so on the final block Right cannot step past the end of the face.
        If Favor = EFavor.Right And i < Me(0).Count - 1 Then
          r += 1
          Exit For
        Else
          Exit For

        End If
      Else
        r += oe
        Exit For
      End If
      i += 1
    Next
    Return r
  End Function

  ''' <summary>
  ''' Negative positions are clamped to 0. At or past the last face position it returns -1, meaning
  ''' there is no position further right in this node. Otherwise it moves one OE step right within
  ''' the line, or jumps to the start of the next line when already at the line's last position.
  ''' </summary>
  Public Function GetBeRightOf(ByVal ebAt As Integer) As Integer
    If ebAt < 0 Then
      ebAt = 0
    End If
    If ebAt >= p_beFaceLast Then
      Return -1
    End If

    Dim beOffsetLine As Integer = 0
    Dim iLine, beFirst, beLast As Integer
    iLine = 0
    beFirst = 0
    beLast = 0
    ' beLast must start at 0 because AnalysePositionFromBe adds to it rather than resetting it.
    AnalysePositionFromBe(ebAt, iLine, beOffsetLine, beFirst, beLast)
    If ebAt < beLast Then
      Dim oe As Integer = BeToOe(ebAt)
      ' Favoring Left keeps a step that lands on a block boundary at the end of the earlier block.
      Return OeToBe(oe + 1, EFavor.Left)
    Else
      Return GetBeFromLineAndBeOffset(iLine + 1, 0)
    End If
  End Function
  ''' <summary>
  ''' Finds the caret's line, then asks for offset -1 on it, which GetBeFromLineAndBeOffset treats
  ''' as that line's last position.
  ''' </summary>
  Public Function GetEbEndOfLine(ByVal ebAt As Integer) As Integer
    Dim beOffsetLine As Integer = 0
    Dim iLine, beFirst, beLast As Integer
    iLine = 0
    beFirst = 0
    beLast = 0
    AnalysePositionFromBe(ebAt, iLine, beOffsetLine, beFirst, beLast)
    Return GetBeFromLineAndBeOffset(iLine, -1)
  End Function
  ''' <summary>
  ''' Finds the caret's line, then asks for offset 0 on it, the line's first position.
  ''' </summary>
  Public Function GetEbStartOfLine(ByVal ebAt As Integer) As Integer
    Dim beOffsetLine As Integer = 0
    Dim iLine, beFirst, beLast As Integer
    iLine = 0
    beFirst = 0
    beLast = 0
    AnalysePositionFromBe(ebAt, iLine, beOffsetLine, beFirst, beLast)
    Return GetBeFromLineAndBeOffset(iLine, 0)
  End Function
  ''' <summary>
  ''' OE 0 is the very start of the face, so -1 reports that there is nothing further left. Inside a
  ''' line it steps one OE left, favoring Right so a boundary lands at the start of the later block.
  ''' At a line start it moves to the end of the previous line.
  ''' </summary>
  Public Function GetBeLeftOf(ByVal ebAt As Integer) As Integer
    Dim oe As Integer
    oe = BeToOe(ebAt)
    If oe = 0 Then
      Return -1
    End If

    Dim beOffsetLine As Integer = 0
    Dim iLine, beFirst, beLast As Integer
    iLine = 0
    beFirst = 0
    beLast = 0
    AnalysePositionFromBe(ebAt, iLine, beOffsetLine, beFirst, beLast)
    If ebAt > beFirst Then
      Return OeToBe(oe - 1, EFavor.Right)
    Else
      Return GetBeFromLineAndBeOffset(iLine - 1, -1)
    End If
  End Function

  Public Sub AnalysePositionFromBe(ByVal beAt As Integer, ByRef iLine As Integer, ByRef beOffset As Integer, ByRef beFirst As Integer, ByRef beLast As Integer)
    Dim b As IBlock
    iLine = 0
    beFirst = 0
    Dim bFound As Boolean = False
    For Each b In Me(0)
      If bFound = False Then
        If beAt < b.p_exactLen Then
          beOffset = beAt
          bFound = True
        Else
          beAt -= b.p_exactLen
        End If
      End If
      beLast += b.p_exactLen
      If b.p_bIsLastOnLine Then
        If bFound Then
          ' The last position of a line is one less than the accumulated length, the same value
          ' GetBeFromLineAndBeOffset gives for offset -1.
          beLast -= 1
          Return
        Else
          iLine += 1
          beFirst = beLast
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Converts a content position to a block position. Chopped blocks use up only exactLen - 1 of ce
  ''' but advance be by the full length. With a chopped block of 5 followed by a block of 4, ce 7
  ''' gives be 5 + 3 = 8; unchopped it would give 7. A ce equal to an unchopped block's length stops
  ''' at that block's end, while a chopped block carries on into the next.
  ''' </summary>
  Public Function CeToBe(ByVal ce As Integer) As Integer

    Dim be As Integer = 0
    For Each bk In Me(0)
      If bk.p_exactLen < ce Then
        If bk.p_bChopped Then
          ce -= bk.p_exactLen - 1
          be += bk.p_exactLen
        Else
          ce -= bk.p_exactLen
          be += bk.p_exactLen
        End If
      ElseIf bk.p_exactLen = ce Then
        If bk.p_bChopped Then
          be += bk.p_exactLen
          ce -= bk.p_exactLen - 1
        Else
          be += ce
          Exit For
        End If
      Else
        be += ce
        Exit For
      End If
    Next

    Return be
  End Function

#End Region

#Region "drawing########"

  '////////////////////////////
  '//////////////////////////// drawing

  '////Dl(all)
  Public Sub SetNewDataTop(ByVal scdTop As Integer)
    ' Nothing happens unless the top actually moves, which spares a walk of the subtree. The child
    ' rack is given the header bottom as its new top and passes the change on to its own members.
    If m_scdTop <> scdTop Then
      'OK at this stage only propagate the changes to downstream members
      'they will propagate listwise to their peers
      'as long as all parents have matching top values
      m_scdTop = scdTop
      If m_RackOfNodes IsNot Nothing Then
        m_RackOfNodes.SetNewDataTop(m_scdTop + m_scHeadHeight)
      End If
    End If
  End Sub
  '//////////////////

  Public ReadOnly Property m_scSubListHeight() As Integer
    Get
      ' The rack's height is reported whatever the expansion state. p_scWholeNodeHeight adds it
      ' only when expanded, while p_scTotalHeight adds it always.
      If m_RackOfNodes IsNot Nothing Then
        Return m_RackOfNodes.p_dHeight
      Else
        Return 0
      End If
    End Get
  End Property

  ''' <summary>
  ''' Forwards to the rack that contains this node, which carries the notice on upward. A node that
  ''' is not in any rack stops here.
  ''' </summary>
  Public Sub PropogateVirticalResizeBackToRoot() Implements INodelistContainer.PropogateVirticalResizeBackToRoot
    If p_rnParent IsNot Nothing Then
      p_rnParent.PropogateVirticalResizeBackToRoot()
    End If
  End Sub

  ''' <summary>
  ''' Marks this node as size-compromised before forwarding, so each level on the way to the root
  ''' gets the flag set through its rack.
  ''' </summary>
  Public Sub PropogateResizeWarningBackToRoot() Implements INodelistContainer.PropogateResizeWarningBackToRoot
    p_bSizeCompromized = True
    If p_rnParent IsNot Nothing Then
      p_rnParent.PropogateResizeWarningBackToRoot()
    End If
  End Sub

#End Region

#Region "Render"

  Property p_bSizeCompromized() As Boolean
    Get
      ' The size-compromised bit is kept in m_NodeFlags next to the forced-expansion and invalid
      ' bits.
      Return (m_NodeFlags And ENodeFlags.SizeComporomized) <> 0
    End Get
    Set(ByVal value As Boolean)
      If value Then
        m_NodeFlags = m_NodeFlags Or ENodeFlags.SizeComporomized
      Else
        m_NodeFlags = m_NodeFlags And Not (ENodeFlags.SizeComporomized)
      End If

    End Set
  End Property

  '/////// Value
  Friend ReadOnly Property p_scdLeft() As Integer
    Get
      Return m_scdLeft
    End Get
  End Property

  '##########################
  '############################
  '###
  '###    BE to CE
  Friend Function BeToCe(ByVal be As Integer, _
                         Optional ByRef b As IBlock = Nothing, _
                         Optional ByRef eBlockOffset As Integer = 0, _
                         Optional ByRef ceOffset As Integer = 0) _
                         As Integer
    ' ceOutOfBlock sums finished runs of unchopped content, while ceOffset carries the position
    ' within the current content across chopped blocks, each counted as exactLen - 1. The loop
    ' variable is the ByRef b, so the caller gets back the last block visited. With unchopped
    ' blocks of 5 and 3, be 5 gives ce 5, and b ends as the second block with eBlockOffset 0.
    Dim ceOutOfBlock As Integer = 0
    For Each b In Me(0)
      ' Reached once be has been used up exactly on a boundary in the previous pass: the result
      ' sits at offset 0 of this block.
      If be = 0 Then
        eBlockOffset = 0
        Exit For
      ElseIf be > b.p_exactLen Then
        'in block. Not last one
        If b.p_bChopped Then
          ceOffset += b.p_exactLen - 1
        Else
          ceOutOfBlock += ceOffset + b.p_exactLen
          ceOffset = 0
        End If
        be -= b.p_exactLen

      ElseIf be = b.p_exactLen Then
        If b.p_bChopped Then
          'bad bet
          ceOffset += be - 1
        Else
          'good
          ceOutOfBlock += be + ceOffset
          ceOffset = 0
        End If
        be = 0

      Else
        '// last one ( be is smaller )
        ceOffset += be
        eBlockOffset = be
        Exit For

      End If
    Next


    '// return result
    Dim ceResult As Integer
    ceResult = ceOutOfBlock + ceOffset

    ' Results past the note's last content position are clamped to it, and the block and content
    ' offsets are moved to the end of the last block visited.
    Dim ceMax As Integer = m_noteBoundTo.p_ceLast
    If ceResult > ceMax Then
      ceResult = ceMax
      If b IsNot Nothing Then
        eBlockOffset = b.p_exactLen - 1
        ceOffset = b.p_contentBound.p_exactLen - 1
      End If
    End If
    Return ceResult

  End Function
#End Region

#Region "setup and instance management########"

  '////////////////////////////
  '//////////////////////////// setup and instance management

  '//////////////// Content
  Friend ReadOnly Property p_notesBoundSublist() As WaspPad.NoteTree.CRackOfNotes Implements INodelistContainer.p_notesBoundSublist
    Get
      ' The child notes come straight from the bound note, so it must be set.
      Return m_noteBoundTo.Notes
    End Get
  End Property

#End Region

#Region "   node list context menu helper"

  ''' <summary>
  ''' Counts the blocks that end a line, which gives 0 before any layout; GetLastLine guards against
  ''' that case.
  ''' </summary>
  Public Function GetNumberOfLines() As Integer
    Dim nline As Integer = 0
    For Each bk In Me(0)
      If bk.p_bIsLastOnLine Then
        nline += 1
      End If
    Next
    Return nline
  End Function

  Public Function GetLastLine() As Integer
    Dim nlines As Integer
    nlines = GetNumberOfLines()
    If nlines > 0 Then
      Return nlines - 1
    End If
    Return 0
  End Function


  Public Function GetBeFromLineAndBeOffset(ByVal iLine As Integer, _
                                           ByVal beOffset As Integer _
                                           ) As Integer
    '// allow use of -1 to select last line
    If iLine = -1 Then
      iLine = GetNumberOfLines() - 1
    End If

    '// looop throu lines and stope when required position found
    Dim iBe As Integer = 0
    For Each bk In Me(0)
      If iLine = 0 Then
        'We have found the line we want. Have an eb offset been special
        'supplied. This is usefull in the case of seeking ends of lines
        If beOffset >= 0 Then
          iBe += beOffset
          Exit For
        Else
          If bk.p_bIsLastOnLine Then
            'End line request, relace the above condition iLine with xcDestination
            iBe += bk.p_exactLen - 1
            Exit For
          Else
            iBe += bk.p_exactLen
          End If
        End If
      Else
        'Step through lines. Once we have stepped through the required # of line, then get results
        iBe += bk.p_exactLen
        If bk.p_bIsLastOnLine Then
          iLine -= 1
        End If
      End If
    Next
    Return iBe
  End Function

  ''' <summary>
  ''' Same walk as GetBeFromLineAndBeOffset, but the target column is a pixel x relative to the
  ''' face. Block widths are subtracted until x falls inside a block, which then measures the exact
  ''' position using the tree's ad hoc graphics; an x beyond the line's end gives the line's last
  ''' position.
  ''' </summary>
  Public Function GetBeFromLineAndScOffset(ByVal iLine As Integer, ByVal scX As Integer) As Integer

    '// allow use of -1 to select last line
    If iLine = -1 Then
      iLine = GetNumberOfLines() - 1
    End If

    '// looop throu lines and stope when required position found
    Dim bOnNode As Boolean = False
    Dim iBe As Integer = 0
    For Each bk In Me(0)
      If iLine <= 0 Then
        'We have found the line we want. Have an eb offset been special
        'supplied. This is usefull in the case of seeking ends of lines
        If scX <= bk.p_scWidth Then
          iBe += bk.GetBeFromScOffset(m_treeParent.m_graphicsAdhoc, scX, m_treeParent.m_RenderDest)
          bOnNode = True
          Exit For
        Else
          If bk.p_bIsLastOnLine Then
            'End line request, relace the above condition iLine with xcDestination
            iBe += bk.p_exactLen - 1
            bOnNode = True
            Exit For
          Else
            iBe += bk.p_exactLen
          End If
        End If
        scX -= bk.p_scWidth
      Else
        'Step through lines. Once we have stepped through the required # of line, then get results
        iBe += bk.p_exactLen
        If bk.p_bIsLastOnLine Then
          iLine -= 1
        End If
      End If
    Next

    'fudge so that if we click anywhere off the node we do not land on the last kar of the node
    If Not bOnNode Then
      iBe -= 1
    End If

    Return iBe
  End Function
#End Region

#Region "caret movements"
  '/////////////////////////
  '////////////////////////  handle edit keys
  '/////////////////////// navigation
  Public Function GetLineFromBe(ByVal be As Integer) As Integer
    ' beFirst and beLast start at 0 as AnalysePositionFromBe requires; only the line index is
    ' kept.
    Dim iLine As Integer
    Dim beOffset As Integer = 0
    Dim beFirst As Integer = 0
    Dim beLast As Integer = 0
    Me.AnalysePositionFromBe(be, iLine, beOffset, beFirst, beLast)

    Return iLine
  End Function

  Public Function GetCaretUp(ByVal be As Integer, ByVal dAtX As Integer) As Integer
    Dim iLine As Integer
    iLine = GetLineFromBe(be)
    If iLine > 0 Then
      Return GetBeFromLineAndScOffset(iLine - 1, dAtX - p_dFaceLeft)
    Else
      Return -1
    End If
  End Function

  ''' <summary>
  ''' Mirror of GetCaretUp: -1 on the last line, otherwise the position under the same x on the next
  ''' line.
  ''' </summary>
  Public Function GetCaretDown(ByVal be As Integer, ByVal dAtX As Integer) As Integer
    Dim iLine As Integer
    iLine = GetLineFromBe(be)
    If iLine < Me.GetNumberOfLines - 1 Then
      Return GetBeFromLineAndScOffset(iLine + 1, dAtX - p_dFaceLeft)
    Else
      Return -1
    End If
  End Function


  '////////////////////  Generate retangles
  'This is from data point tpo node point
  Public Function GetScdFromBe(ByVal be As Integer) As Point
    ' Returns the data-space point of a caret position. Without a tree there is no graphics to
    ' measure with, so the node's top-left corner is returned. A move down is made only at the
    ' first block of each later line, using the height of the previous line's last block.
    Dim scdPos As Point = New Point(m_scdLeft, m_scdTop)
    If m_treeParent Is Nothing Then
      Return scdPos
    End If
    Dim bInLine As Boolean = True
    Dim dLineHt As Integer = 0
    For Each b In Me(0)
      If b.p_bIsFirstOnLine And Not bInLine Then
        scdPos.Y += dLineHt
        scdPos.X = m_scdLeft
      End If
      bInLine = False

      ' A position equal to a block's last index is measured inside that block, so a caret at the
      ' end of a line stays on that line instead of wrapping to the start of the next.
      If be = b.p_exactLen - 1 Then
        scdPos.X += b.GetScOffsetFromBe(m_treeParent.m_graphicsAdhoc, be, m_treeParent.m_RenderDest)
        Exit For
      Else
        If be >= b.p_exactLen Then
          be -= b.p_exactLen
          scdPos.X += (b.p_scWidth)
        Else
          scdPos.X += b.GetScOffsetFromBe(m_treeParent.m_graphicsAdhoc, be, m_treeParent.m_RenderDest)
          Exit For
        End If
      End If
      If b.p_bIsLastOnLine Then
        dLineHt = b.p_scLineHeight
      End If
    Next
    ' X began at the indent, so adding one font height shifts it past the handle column onto the
    ' face.
    scdPos.X += m_scFontHeight
    Return scdPos
  End Function
#End Region

#Region "####### caret support flashing etc"

  ''' <summary>
  ''' Without a tree there is nothing to scroll; this happens while parsing, before the node is
  ''' attached.
  ''' </summary>
  Public Sub EnsureCaret(ByVal exactAt As Integer)
    If m_treeParent Is Nothing Then
      ' Can parse before tab page is set, and a child can try to establish the caret
      Return
    End If
    Dim scsRect As Rectangle = GetCaretRect(exactAt)
    m_treeParent.EnsureCaret(scsRect, Me)
  End Sub

  ''' <summary>
  ''' The caret is 2 pixels wide and one font height tall, moved by the tree's data offset into
  ''' screen space. Without a tree it is the default empty rectangle.
  ''' </summary>
  Public Function GetCaretRect(ByVal exactAt As Integer) As Rectangle
    If m_treeParent Is Nothing Then
      Return Nothing
    End If

    Dim pos As Point
    pos = GetScdFromBe(exactAt)
    Dim size As New Size(2, m_scFontHeight)
    Dim scsRect As New Rectangle(pos, size)
    scsRect.Offset(m_treeParent.m_ptDataOffset)
    Return scsRect

  End Function
#End Region

#Region "trivial"
  '/////////// Key
  Public ReadOnly Property m_sKey() As String
    Get
      Return Me.m_noteBoundTo.p_sKey
    End Get
  End Property

  '/////////// Top
  Friend ReadOnly Property p_scdTop() As Integer
    Get
      Return m_scdTop
    End Get
  End Property

#End Region

#Region "Sizing calculations"

  '/////////// Bottom( even if closed )
  Friend ReadOnly Property p_scdBottom() As Integer
    Get
      ' Uses the whole node height, so the bottom includes the children only while expanded.
      Return m_scdTop + p_scWholeNodeHeight
    End Get
  End Property

  '/////////// total node height
  Friend ReadOnly Property p_scTotalHeight() As Integer
    Get
      ' Header plus child list in any expansion state, unlike p_scWholeNodeHeight.
      Return m_scHeadHeight + m_scSubListHeight
    End Get
  End Property

  '/////////// header height
  Friend ReadOnly Property p_scHeadHeight() As Integer
    Get
      Return m_scHeadHeight
    End Get
  End Property

  '/////////// sublist height
  Friend ReadOnly Property p_scSubListHeight() As Integer
    Get
      Return m_scSubListHeight
    End Get
  End Property

#End Region

#Region "  scaling"

  '////////////// Note (note must be same as for contetn)
  Friend ReadOnly Property p_iNetRelScale() As Integer Implements INodelistContainer.p_iNetRelScale
    Get
      ' Scale is relative to the containing rack, so the node must be in a rack when this is read.
      Return p_rnParent.p_iNetRelScale
    End Get
  End Property

#End Region

#Region "runtimes"

  '- clean runtimes. set to nothing and disload assigned any automatic variables
  Public Sub Update(ByVal g As Graphics)
  End Sub
#End Region

#Region "   Content interactions"

  Public ReadOnly Property p_bShowingSubNodes() As Boolean
    Get
      ' Both this and p_bMeasuringNodes simply report the expansion state.
      Return IsExpanded
    End Get
  End Property
  Public Function DtoR(ByVal d As Integer) As Double
    ' The conversions use the scale relative to the containing rack, not the absolute m_iNetScale.
    Return general.modScale.DtoR(d, p_iNetRelScale)
  End Function
  Public Function RtoD(ByVal r As Double) As Integer
    Return general.modScale.RtoD(r, p_iNetRelScale)
  End Function
  Public Function RptToDpt(ByVal rPt As PointF) As Point
    Return general.modScale.RptToDpt(rPt, p_iNetRelScale)
  End Function
  Public ReadOnly Property p_bMeasuringNodes() As Boolean
    Get
      Return IsExpanded
    End Get
  End Property

#End Region

#Region "coordinate space conversions"

  Public ReadOnly Property p_scsLeft() As Integer
    Get
      ' Screen coordinates are data coordinates plus the tree's scroll or data offset; p_scsTop
      ' and p_scsBottom follow the same rule.
      Return m_treeParent.m_ptDataOffset.X + m_scdLeft
    End Get
  End Property

  Public ReadOnly Property p_scsTop() As Integer
    Get
      Return m_treeParent.m_ptDataOffset.Y + m_scdTop
    End Get
  End Property

  Public ReadOnly Property p_scsBottom() As Integer
    Get
      Return m_treeParent.m_ptDataOffset.Y + m_scdTop + p_scWholeNodeHeight
    End Get
  End Property

#End Region

#Region "      drawing"

  '////////////////// Whole Body height
  Public ReadOnly Property p_scWholeBodyHeight() As Integer
    Get
      ' Gives the same result as p_scWholeNodeHeight: children are counted only while expanded.
      Dim h As Integer = Me.m_scHeadHeight
      If p_bIsExpanded Then
        h += m_scSubListHeight
      End If
      Return h
    End Get
  End Property

  Public ReadOnly Property p_scsWholeNodeBottom() As Integer
    Get
      Return m_treeParent.m_ptDataOffset.Y + m_scdTop + p_scWholeNodeHeight
    End Get
  End Property
  ''' <summary>
  ''' Depth-first pre-order search of the nodes that exist. Collapsing clears a rack, so the
  ''' subtrees of collapsed nodes are not searched.
  ''' </summary>
  Public Function GetNodeFromKey(ByVal sKey As String) As CNode
    If Me.p_sKey = sKey Then
      Return Me
    Else
      Dim Node As CNode
      For Each nd As CNode In Me.Nodes
        Node = nd.GetNodeFromKey(sKey)
        If Node IsNot Nothing Then
          Return Node
        End If
      Next
    End If
    Return Nothing
  End Function
#End Region

#Region "selections"

  ''' <summary>
  ''' Recurses into every child node in the rack and so reaches every descendant that exists.
  ''' </summary>
  Public Sub ClearAllSelectionFlags()
    '// loop through children
    For Each nd As CNode In Me.Nodes
      'Inform child to clear selections
      nd.ClearAllSelectionFlags()
    Next
  End Sub

#End Region

#Region "   node list access"

  '////////////////////////////// Parent
  Public ReadOnly Property p_nodesParent() As CRackOfNodes
    Get
      ' Alias of p_rnParent, the rack holding this node and its siblings.
      Return p_rnParent
    End Get
  End Property
#End Region

#Region " invallidate me"

  Public Sub InvalidateTotal()
    If m_treeParent IsNot Nothing Then
      ' Full-height area from the indent to the total page width, children included while
      ' expanded.
      m_treeParent.Invalidate(p_scsRectWholeNode_Total)
    End If
  End Sub

  Public Sub InvalidateHeaderLine()
    If m_treeParent IsNot Nothing Then
      ' Only the header row, from x 0 across the page width.
      m_treeParent.Invalidate(Me.GetScsRectHeaderLine)
    End If
  End Sub

  Public Sub InvalidateTotalLine()
    If m_treeParent IsNot Nothing Then
      ' The whole row from x 0 across the total page width, children included while expanded.
      m_treeParent.Invalidate(Me.p_scsRectTotalNodeLine)
    End If
  End Sub

#End Region

  Friend Sub Remove()
    ' A detached node has no rack to remove itself from, so nothing happens.
    If p_rnParent IsNot Nothing Then
      p_rnParent.Remove(Me)
    End If
  End Sub

#Region "Event handlers to be extended"

  Public Overridable Sub TearDown()
    ' Recurses through the children; an override must call this to keep tearing down the subtree.
    For Each Node As CNode In m_RackOfNodes
      Node.TearDown()
    Next
  End Sub

  '////////////////// Invalidate
  Friend Sub Invallidate()
    ' Clears the tree link directly, bypassing the p_treeParent setter, and recurses, so the whole
    ' subtree loses its tree. The methods guarded by m_treeParent checks then do nothing.
    m_treeParent = Nothing
    For Each Node As CNode In Nodes
      Node.Invallidate()
    Next
  End Sub

#End Region

#Region " hooks to translate and moderate editor requests(here inherited by the custom ndoe)"

  Public Overridable Sub Event_DoubleClick()
  End Sub

  Public Overridable Sub Event_TextChangedByUser()
  End Sub

#End Region

#Region "manage drag and drop( despatchers( to be subclassed))"

  Public Function MakeDuplicateListOfNodes() As IList
    ' Copies the children into a separate Collection so that a caller can change the rack while
    ' walking the copy.
    Dim cNodes As New Collection
    For Each Node As CNode In Me.Nodes
      cNodes.Add(Node)
    Next
    Return cNodes
  End Function

  Public Overridable Sub Event_MouseDragStarted(ByVal e As System.Windows.Forms.MouseEventArgs)
  End Sub

  Public Overridable Sub Event_DragDrop(ByVal drgevent As DragEventArgs)
    ' The default refuses every drop; subclasses override it to accept some.
    drgevent.Effect = DragDropEffects.None
  End Sub


#End Region

#Region "   list access propoties"

  '////////////////////////////// Furtherest visible descendant
  Public ReadOnly Property p_nodeFurthestVisibleDescendant() As CNode
    Get
      ' The last row drawn for this subtree: while expanded it follows the last child down.
      ' p_nodeAbove uses it to find the row drawn just above a node.
      If IsExpanded Then
        Return Nodes.Item(Nodes.Count - 1).p_nodeFurthestVisibleDescendant
      Else
        Return Me
      End If
    End Get
  End Property

  '////////////////////////////// Index
  Public ReadOnly Property p_index() As Integer
    Get
      Dim nlist As CRackOfNodes
      nlist = p_rnParent
      If nlist IsNot Nothing Then
        ' IndexOf is looked up in the containing rack; a detached node reports 0.
        Return nlist.IndexOf(Me)
      End If
      Return 0
    End Get
  End Property

  '////////////////////////////// Node above
  Public ReadOnly Property p_nodeAbove() As CNode
    Get
      Dim iIndex As Integer
      Dim paragraphRelative As CNode

      ' Visible order: the row above is the deepest visible descendant of the previous sibling, or
      ' the parent node for a first child. It is Nothing for the first root-level node and needs a
      ' containing rack.
      iIndex = p_rnParent.IndexOf(Me)
      If iIndex > 0 Then
        paragraphRelative = p_rnParent.Item(iIndex - 1)
        Return paragraphRelative.p_nodeFurthestVisibleDescendant
      Else
        Return m_nodeParent
      End If
    End Get
  End Property


  '//////////// Node previous - ignore solution view
  Public ReadOnly Property p_nodePrevious() As CNode
    Get
      ' Sibling order only, ignoring expansion; Nothing for a first child.
      Dim iIndex As Integer
      iIndex = p_index
      If iIndex > 0 Then
        Return p_rnParent.Item(iIndex - 1)
      Else
        Return Nothing
      End If
    End Get
  End Property

  '////////////////////// noderelative
  Public ReadOnly Property p_nodeRelative(ByVal d As EVDirection) As CNode
    Get
      Select Case d
        Case EVDirection.Down
          Return p_nodeBelow
        Case EVDirection.Up
          Return p_nodeAbove
        Case Else
          Return Nothing
      End Select
    End Get
  End Property

  '////////////////////////////// Node below
  Public ReadOnly Property p_nodeBelow() As CNode
    Get
      ' Visible order: the first child when expanded, otherwise the nearest next sibling of this
      ' node or of an ancestor. It is Nothing after the last visible row.
      If IsExpanded Then
        'first chuld
        Return Nodes.Item(0)
      Else
        'find first parent that has a next and return it
        Dim nd, ndN As CNode

        nd = Me
        While nd IsNot Nothing
          ndN = nd.p_nodeNext
          If ndN IsNot Nothing Then
            Return ndN
          End If
          nd = nd.p_nodeParent
        End While
        Return Nothing
      End If
    End Get
  End Property

  '////////////// Node next
  Public ReadOnly Property p_nodeNext() As CNode
    Get
      ' Nothing for the last sibling; needs a containing rack.
      Dim iIndex As Integer = p_index
      ' Is the list ready?
      If iIndex < p_rnParent.Count - 1 Then
        Return p_rnParent.Item(iIndex + 1)
      End If
      Return Nothing
    End Get
  End Property

  '////////////////// Get global index
  Friend Function GetGlobalIndexSlowly() As Integer
    ' The result is this node's index among its siblings plus the parent's GetIndentSlowly value
    ' plus 1. A node that is detached, or missing from its rack, breaks into the debugger and
    ' returns -1.
    Dim iIndex As Integer
    Dim rnParent As CRackOfNodes
    rnParent = p_rnParent

    ' Do we have a list to look here?
    If rnParent IsNot Nothing Then
      iIndex = rnParent.IndexOf(Me)
      If iIndex >= 0 Then
        If m_nodeParent IsNot Nothing Then
          iIndex += m_nodeParent.GetIndentSlowly() + 1
        End If
      Else
        Debugger.Break()
        Return -1

      End If
    Else
      Debugger.Break()
      Return -1
    End If
    Return iIndex
  End Function

#End Region

#Region "   Visibilityless traversals"

  '//////////////////////
  '////////////////////// visibility less traversals

  '//////////////// ensure visible
  Public Sub EnsureVisible()
    ' The tree scrolls the node into view; a detached node does nothing.
    If m_treeParent IsNot Nothing Then
      m_treeParent.EnsureNodeVisible(Me)
    End If

  End Sub

#End Region

#Region "   visible node traversals"

#Region "   Node"

  '//////////////////////
  '////////////////////// visible nodes

  '//////////////////// List

  Public ReadOnly Property Nodes() As CRackOfNodes
    Get
      Return m_RackOfNodes
    End Get
  End Property

#End Region

#Region "   Open"


  '////////////////////////// Expandable
  Public ReadOnly Property p_bExpandable() As Boolean
    Get
      ' Counts child notes, while p_bIsExpandable asks p_bHasChildren and also tolerates a missing
      ' note.
      Return m_noteBoundTo.Notes.Count > 0
    End Get
  End Property
#End Region

#End Region


  '////////////////////// Expand/Contract
  Public Sub Expand(Optional ByVal ActionSource As WaspPad.Navigate.EActionSource = WaspPad.Navigate.EActionSource.Application)
    'invoke through an event to allow trees to gracefully refuse
    'the events are then intercepted in application
    If Not IsExpanded And p_bExpandable Then

      ' A request is made only when the node is collapsed and has children. With a tree, the
      ' request goes through the tree's event, which decides whether to expand; without a tree the
      ' flag is set directly.
      If m_treeParent IsNot Nothing Then
        m_treeParent.Event_NodeRequestsExpansion(Me, ActionSource)
      Else
        IsExpanded = True
      End If
    End If
  End Sub

  Public Sub Collapse(ByVal ActionSource As Navigate.EActionSource)
    '// Has in invaldate cache
    If IsExpanded Then
      ' Unlike Expand, this has no detached path and needs a tree.
      m_treeParent.Event_NodeRequestsCollapse(Me, ActionSource)
    End If
  End Sub
  '/////////////// hook on node visibility changes

#Region "** Event responders (override and call super to retain system services **)"

  '//////////////////////////// Event hooks
  Friend Overridable Sub OnBeforeExpand()
  End Sub
  Friend Overridable Sub OnAfterExpand()
  End Sub
  Friend Overridable Sub OnBeforeContract()
  End Sub
  Friend Overridable Sub OnAfterContract()
  End Sub

  Friend Overridable Sub OnAfterSelect()
  End Sub

#End Region

#Region " Expander"

  Public ReadOnly Property p_scsExpander() As Rectangle
    Get
      ' The big expander square is converted to client coordinates by the tree.
      Return m_treeParent.DrectToCrect(p_scdBigExpander)
    End Get
  End Property
#End Region

#Region " selection and focus"

  Public Function IsHitOnExpander(ByVal x As Integer, ByVal y As Integer) As Boolean
    ' x and y are in the same screen space as p_scsExpander.
    Return p_scsExpander.Contains(x, y)
  End Function

  '//////////////////// Opem state
  Friend Property IsExpanded() As Boolean
    Get
      Return Me.p_bIsExpanded
    End Get
    Set(ByVal value As Boolean)
      Me.p_bIsExpanded = value
    End Set
  End Property

  Public ReadOnly Property p_ExpansionState() As FNodeFlags
    Get
      ' None for leaves, otherwise Open or Closed from the current expansion state; Render uses it
      ' to decide whether to draw a plus, a minus or a plain marker.
      If p_bIsExpandable Then
        If IsExpanded Then
          Return FNodeFlags.Open
        End If
        Return FNodeFlags.Closed
      End If

      Return FNodeFlags.None
    End Get
  End Property
#End Region 'aliases existing

#Region "##########text manipulations"
#Region "   text access"


#Region "   Indents"

  Public Function GetIndentSlowly() As Integer Implements INodelistContainer.GetIndentSlowly
    ' Depth comes from the containing rack; a detached node reports 0.
    If p_rnParent Is Nothing Then
      Return 0
    End If
    Return p_rnParent.GetIndentSlowly
  End Function

  'should always be root level list
  Public ReadOnly Property p_beLast() As Integer
    Get
      ' Last face position floored at 0, so before layout this gives 0 where p_beFaceLast gives
      ' -1.
      If m_exactFaceLen > 0 Then

        Return Me.m_exactFaceLen - 1

      Else

        Return 0
      End If
    End Get
  End Property

#End Region

#End Region

#End Region
  '
#Region " hit detection   major confusion on screen coordinates "

  ''' <summary>
  ''' Above the top or inside the header, the point is hit-tested against this node's face, whose
  ''' hit test clamps y into range. Below the header, an expanded node with children hands the point
  ''' to its child rack; anything else falls back to the face.
  ''' </summary>
  Public Function GetPartHitFromDataPt(ByVal scdPt As Point) As CHitResult
    Dim dBottom As Integer = p_scdBottom
    Dim HitResult As CHitResult = Nothing
    If scdPt.Y < p_scdTop Then
      '//  we are too high
      HitResult = GetHeaderPartHitFromDataPt(scdPt)
    ElseIf scdPt.Y < p_scdTop + m_scHeadHeight Then
      '// now we are in heading
      HitResult = GetHeaderPartHitFromDataPt(scdPt)
    ElseIf Me.Nodes.Count > 0 And Me.p_bIsExpanded Then
      'Loop through child nodes in your range
      HitResult = Me.Nodes.GetNodeHeaderHitFromDataPt(scdPt)
    Else
      HitResult = GetHeaderPartHitFromDataPt(scdPt)
    End If
    Return HitResult
  End Function

  Public ReadOnly Property p_iNetScale() As Integer
    Get
      ' Absolute scale from the last precalc, unlike p_iNetRelScale, which is relative to the
      ' rack.
      Return m_iNetScale
    End Get
  End Property

#End Region

#Region "cursor hit tests experimental"

  ''' <summary>
  ''' Finds the face position and block rectangle for the point, then sorts the hit by x. Left of
  ''' the face lies the handle column, where a point inside the small expander of an expandable node
  ''' counts as Expander and anything else as Handle. From the face onward the hit is Face.
  ''' </summary>
  Public Function GetHeaderPartHitFromDataPt(ByVal scdPt As Point) As CHitResult
    Dim ActualBlockHit As EActualBlockHit = EActualBlockHit.Unkown
    Dim beNodeHit As Integer
    Dim rectBlockScd As Rectangle
    beNodeHit = GetBeFromScPoint(scdPt, rectBlockScd, ActualBlockHit)
    Dim HitResult As CHitResult
    HitResult = New CHitResult(Me, beNodeHit, ActualBlockHit, rectBlockScd)
    If scdPt.X < m_scdLeft + m_scFontHeight Then
      Dim hitRect As Rectangle
      Dim scM As Integer = 0
      hitRect = GetScdRectSmallExpander(scM)
      If hitRect.Contains(scdPt) And Me.p_bExpandable Then
        HitResult.m_NodeHitBit = ENodeHitBit.Expander
      Else
        HitResult.m_NodeHitBit = ENodeHitBit.Handle
      End If
    Else
      HitResult.m_NodeHitBit = ENodeHitBit.Face
    End If
    Return HitResult
  End Function

  'should also return contentbit  berserial if it becomes usefull
  Public Function GetNodeFromDataPt(ByVal ptScd As Point) As CNode

    ' Try for current
    Dim iChildHit As Integer
    Dim ndHit As CNode


    '/// if outside our range return null
    Dim rectWhole As Rectangle
    ' Outside the whole-node rectangle gives Nothing, a point in the header gives this node, and
    ' otherwise the rack finds the covering child and the search repeats inside it. Space below
    ' the header with no child under it still counts as this node.
    rectWhole = p_scdRectWholeNode
    If rectWhole.Contains(ptScd) Then
      '// if hit is in my header then return me
      If p_scdRectHeaderLine.Contains(ptScd) Then Return Me

      '// If my sublist is being rendered, test for hit (recursive fn)
      iChildHit = 0
      ndHit = Me.Nodes.GetNodeFromDataPt(ptScd, iChildHit)

      If ndHit IsNot Nothing Then
        'Test each of my children ( recursive call down the tree )
        Return ndHit.GetNodeFromDataPt(ptScd) 'pass on the hit and get its results

      Else
        Return Me ' whole node hit.  next must be in my sublist

      End If

    Else
      Return Nothing
    End If

  End Function
#End Region

#Region " used for sibling , parent detection in routing insertions after a drop happens"
  Friend Function IsScdYInside(ByVal scdY As Integer) As Boolean
    ' Half-open range: the top belongs to this node and the bottom belongs to whatever follows.
    Return scdY >= p_scdTop And scdY < p_scdBottom
  End Function
#End Region

#Region "###########clean empty duplicates"
  Public ReadOnly Property p_rnParentSpace() As CRackOfNodes
    Get
      ' Same rack as p_nodesParent and p_rnParent.
      Return p_nodesParent
    End Get
  End Property
#End Region

#Region "calculations"

  Friend Function GetFaceWidthFromCachedValues() As Integer
    ' Page width minus the indent, the handle column and a 10-pixel margin: page 600, indent 40
    ' and font 16 give 534. A value of 0 or less makes EnsureInterfacePrecalcs skip the layout.
    Return m_treeParent.m_scPageWidth - _
                    (m_scdLeft _
                      + m_scFontHeight _
                      + 10)
  End Function
  Friend Function EnsureInterfacePrecalcs(ByVal ri As CRecacheInfo, ByVal scdTop As Integer, _
                                          ByVal iIndent As Integer, ByVal scdIndent As Integer) As Integer
    ' Left, scale and top are stored before the face width is computed, because
    ' GetFaceWidthFromCachedValues and the font height read them.
    m_scdLeft = scdIndent
    Dim font As CFont = modScale.GetFont(ri.m_iNetScale)
    m_iNetScale = ri.m_iNetScale
    Dim scWidth As Integer = GetFaceWidthFromCachedValues()
    m_scdTop = scdTop
    ' With no room for a face, the header is not laid out, and the returned top is the incoming
    ' one with no header height added.
    If scWidth > 0 Then
      'reformat whole for new width

      EnsureHeadInterfaceSizePrecalcs(scWidth, ri)
      ' After the header, scdTop is the top of the first child row; with a top of 100 and a header
      ' of 20, the children start at 120.
      scdTop += Me.p_scHeadHeight
      Dim riChild As New CRecacheInfo(ri, ri.m_iNetScale)
      If p_bIsExpanded Then
        ' The child scale is the parent's plus the rack's relative step, clamped to the range
        ' k_iScaleMin to k_iScaleMax; a scale of 3 with step +1 and a maximum of 5 gives 4.
        Dim scdTopChild As Integer = scdTop
        'lets assume child is one step bigger as per conventions
        riChild.m_iNetScale = Math.Max(Math.Min(riChild.m_iNetScale + Nodes.p_iRelScale, k_iScaleMax), k_iScaleMin)


        Dim iIndentChild As Integer = iIndent + 1
        ' Children sit one indent level deeper, and the tree converts that level to a pixel
        ' indent.
        Dim scdIndentChild As Integer = m_treeParent.GetIndentAmountFromIndent(iIndentChild)
        'return next line
        scdTop = Nodes.EnsureInterfacePrecalcs(riChild, scdTopChild, iIndentChild, scdIndentChild)

      Else
        'reformat part visible part leave big part for now
        Nodes.Clear()
      End If
    End If
    Return scdTop
  End Function

  ''' <summary>
  ''' Rebuilds the face from scratch. Column 0 is replaced with an empty list and every content of
  ''' the note appends its blocks through a shared CAddBlockArgs that carries the line state, then
  ''' the face length, header height and width are recorded. If no font is found for the scale, the
  ''' block list stays empty and the other caches keep their old values.
  ''' </summary>
  Public Sub EnsureHeadInterfaceSizePrecalcs(ByVal scWidth As Integer, ByVal ri As CRecacheInfo)

    '// insert meat of recache routine bid by parent

    Dim scFontHeightLarge As Integer = 0
    Me(0) = New Collection(Of IBlock)
    '###############
    '###############
    '### HeadPart

    Dim fontLocal As CFont = modScale.GetFont(ri.m_iNetScale)
    If fontLocal IsNot Nothing Then

      'Make arguments for the node position in the host note in each content
      Dim abNode As New CAddBlockArgs
      ' The first block always starts a line, so line walks that key off p_bIsFirstOnLine work
      ' from the first block.
      abNode.m_NextBlockIsFirstOnLine = EFirstOnLine.Yes
      abNode.m_fNetScaledDefault = fontLocal
      abNode.m_fontDefault = fontLocal
      abNode.m_iNumLines = 0
      abNode.m_scWidth = scWidth
      ' The argument object points at the new column 0 list, so AddBlocks appends straight into
      ' this node's cache.
      abNode.m_zBlocks = Me(0)
      abNode.m_scLineHeight = 0
      abNode.m_nodeTarget = Me


      ' Content position accumulator, starting at 0 and handed to every content's AddBlocks.
      Dim beContent As Double = 0
      Dim iC As Integer = 1
      For Each c In m_noteBoundTo(0)
        ' iC starts at 1, so the flag is true only for the last content.
        abNode.m_bLastContent = (iC = m_noteBoundTo(0).Count)

        c.AddBlocks(ri, abNode, beContent)
        iC += 1
      Next
      ' Ensures the final block ends a line; GetNumberOfLines and the line walks depend on that
      ' mark.
      abNode.SetLastBlockInListAsLastBlockOnLine()
      m_exactFaceLen = abNode.m_exactFaceLen
      ' An empty note still gets a face length of 1, so there is one caret position.
      If m_exactFaceLen = 0 Then
        m_exactFaceLen = 1
      End If

      If abNode.m_iNumLines = 0 Then
        abNode.m_iNumLines = 1
      End If


      Me.m_scHeadHeight = abNode.m_scParagraphHeight

      ' A header with no measured paragraph height still takes up one font height.
      If Me.m_scHeadHeight = 0 Then
        m_scHeadHeight = fontLocal.m_scFontHeight
      End If
      m_scWidth = scWidth
    End If

  End Sub

#End Region
  '/////////////// in list expandable flag
  Public ReadOnly Property p_bIsExpandable() As Boolean
    Get
      ' Tolerates an unbound node and asks the note's p_bHasChildren, unlike p_bExpandable.
      Return m_noteBoundTo IsNot Nothing AndAlso m_noteBoundTo.p_bHasChildren
    End Get
  End Property

#Region "####################################################################"

#Region "actual screen coordinates of nodes"

#Region "hat bits"

  ''' <summary>
  ''' Scaled handle geometry: the row unit and its half, quarter and eighth, an expander rectangle
  ''' and a tag edge.
  ''' </summary>
  Public Structure CHatBits
    Friend m_iNetScale As Integer
    Friend m_scRowUnit As Integer
    Friend m_scHalfRowUnit As Integer
    Friend m_scQtrRowUnit As Integer
    Friend m_sc8thRowUnit As Integer
    Friend m_scExpRect As Rectangle
    Friend m_scTagRight As Integer
  End Structure
  ''' <summary>
  ''' With a row unit of 16: half 8, quarter 4, eighth 2, an 8 by 8 expander at x = left - 12 and y
  ''' = top + 4, and the tag edge at left - 16. CInt on a Double rounds halves to even, so 18 / 4 =
  ''' 4.5 becomes 4.
  ''' </summary>
  Public Function MakeHatBits(ByVal ri As CRenderInfo) As CHatBits
    Dim hb As New CHatBits

    Dim scsPt As New Point
    scsPt.Y = m_scdTop + m_treeParent.m_ptDataOffset.Y
    scsPt.X = m_scdLeft + m_treeParent.m_ptDataOffset.X

    hb.m_iNetScale = ri.m_iNetScale
    hb.m_scRowUnit = modScale.GetScRowUnit(hb.m_iNetScale)
    hb.m_scHalfRowUnit = CInt(modScale.GetScRowUnit(hb.m_iNetScale) / 2)
    hb.m_scQtrRowUnit = CInt(modScale.GetScRowUnit(hb.m_iNetScale) / 4)
    hb.m_sc8thRowUnit = CInt(modScale.GetScRowUnit(hb.m_iNetScale) / 8)
    '////// EXPANDER RECT
    hb.m_scExpRect = New Rectangle
    hb.m_scExpRect.Height = hb.m_scHalfRowUnit
    hb.m_scExpRect.Width = hb.m_scHalfRowUnit
    hb.m_scExpRect.X = scsPt.X - (hb.m_scRowUnit - hb.m_scQtrRowUnit)
    hb.m_scExpRect.Y = scsPt.Y + hb.m_scQtrRowUnit
    '////// BLOCK RECT
    hb.m_scTagRight = scsPt.X - hb.m_scRowUnit
    Return hb
  End Function

#End Region

#End Region

  Friend Function GetScsRectWholeNode(ByVal ptData As Point) As Rectangle
    ' The data-space whole-node rectangle is moved by the given offset instead of the tree's own.
    Dim rect As Rectangle = p_scdRectWholeNode
    rect.Offset(ptData)
    Return rect
  End Function

#Region "         ???? old guff"

#Region "paragraph rect believed to be screenable"
  '//////////////////// Nod ebounds Xb
  '//////////////////////////////////  
  Public ReadOnly Property p_scsRectWholeNode() As Rectangle
    Get
      ' Uses the tree's current data offset, so the result changes as the view scrolls.
      Return GetScsRectWholeNode(m_treeParent.m_ptDataOffset)
    End Get
  End Property

#End Region

#Region "whole paragraph rect including both header and subnodes"

#Region "    subbody rect"

  '//////////////////////////////// Node rect Xb1
  Public ReadOnly Property p_scWholeNodeHeight() As Integer
    Get
      ' Includes the child list only while expanded. p_scTotalHeight adds the child list height in
      ' any state.
      If p_bIsExpanded Then
        Return Me.m_scHeadHeight + Me.m_scSubListHeight
      Else
        Return Me.m_scHeadHeight
      End If
    End Get
  End Property

  ''' <summary>
  ''' Runs to the total page width, where p_scdRectWholeNode uses the page width.
  ''' </summary>
  Public ReadOnly Property p_scdRectWholeNode_Total() As Rectangle
    Get
      Return New Rectangle(Me.m_scdLeft, _
                           Me.m_scdTop, _
                           Me.m_treeParent.m_scTotalPageWidth - Me.m_scdLeft, _
                           p_scWholeNodeHeight)
    End Get
  End Property
  Public ReadOnly Property p_scsRectWholeNode_Total() As Rectangle
    Get
      Dim rect As Rectangle = p_scdRectWholeNode_Total
      rect.Offset(m_treeParent.m_ptDataOffset)
      Return rect
    End Get
  End Property

#End Region

#Region "rectangles needed for contment finding for dragdrop"
  '//////////////////////////////  ???????  used  for drag and drop
  Public ReadOnly Property p_scdRectWholeNode() As Rectangle
    Get
      ' Width is the page width minus the indent, and height includes the children only while
      ' expanded.
      Return New Rectangle(m_scdLeft, m_scdTop, _
              m_treeParent.m_scPageWidth - m_scdLeft, _
              p_scWholeNodeHeight)
    End Get
  End Property
#End Region
#End Region

#Region "??data point for whole line for handle rendering"

  Public ReadOnly Property p_scsRectTotalNodeLine() As Rectangle
    Get
      Dim rect As Rectangle
      rect = p_scdRectTotalNodeLine
      rect.Offset(m_treeParent.m_ptDataOffset)
      Return rect
    End Get
  End Property


  ''' <summary>
  ''' Starts at x 0, not at the indent, so the handle column is included.
  ''' </summary>
  Public ReadOnly Property p_scdRectTotalNodeLine() As Rectangle
    Get
      Return New Rectangle(0, Me.m_scdTop, m_treeParent.m_scTotalPageWidth, p_scWholeNodeHeight)
    End Get
  End Property
  Public ReadOnly Property p_scdRectWholeNodeLine() As Rectangle
    Get
      Return New Rectangle(0, Me.m_scdTop, m_treeParent.m_scPageWidth, p_scWholeNodeHeight)
    End Get
  End Property

#End Region

#Region "        handle partial node"

#Region " Handle rect"

#Region " small expander rect doc"

  ''' <summary>
  ''' The expander template comes from modScale for this node's scale, moved to the node's top-left.
  ''' scM is returned for Render, which uses it as the expander's centre offset.
  ''' </summary>
  Friend Function GetScdRectSmallExpander(ByRef scM As Integer) As Rectangle
    Dim crSmallExpander As CFontRect

    crSmallExpander = modScale.GetExp(p_iNetScale)


    scM = crSmallExpander.m_scM
    'retangle is offset so that just top line is expander
    Dim rect As Rectangle = crSmallExpander.m_rectangle
    rect.Offset(m_scdLeft, m_scdTop)
    Return rect
  End Function

  Friend Function GetScsRectSmallExpander(ByRef scM As Integer) As Rectangle
    Dim rect As Rectangle = GetScdRectSmallExpander(scM)

    ' Same rectangle shifted into screen space by the tree's data offset.
    rect.Offset(m_treeParent.m_ptDataOffset)
    Return rect
  End Function

#End Region 'exists

#End Region

  Friend Function GetScsRectHeaderLine_Total() As Rectangle
    ' Header row across the total page width.
    Return New Rectangle(0 + m_treeParent.m_ptDataOffset.X, _
                         m_scdTop + m_treeParent.m_ptDataOffset.Y, _
                         m_treeParent.m_scTotalPageWidth, _
                         m_scHeadHeight)
  End Function

  Friend Function GetScsRectHeaderLine() As Rectangle
    ' Header row across the page width.
    Return New Rectangle(0 + m_treeParent.m_ptDataOffset.X, _
                         m_scdTop + m_treeParent.m_ptDataOffset.Y, _
                         m_treeParent.m_scPageWidth, _
                         m_scHeadHeight)
  End Function

  Friend Function GetScsRectHandle(ByVal ptData As Point) As Rectangle
    ' Handle area: from the left edge to the indent, one header high.
    Return New Rectangle(0 + ptData.X, _
                         m_scdTop + ptData.Y, _
                         m_scdLeft, _
                         m_scHeadHeight)
  End Function

#End Region

#Region "big line for handles"

  ''' <summary>
  ''' A square one font height on each side at the top-left, the same column that p_dFaceLeft skips.
  ''' </summary>
  Public ReadOnly Property p_scdBigExpander() As Rectangle
    Get
      '// header only( small expander )
      Return New Rectangle(m_scdLeft, _
                         m_scdTop, _
                         Me.m_scFontHeight, _
                         Me.m_scFontHeight)
    End Get
  End Property
  ''' <summary>
  ''' Returns the header rectangle in data space, without the tree's data offset.
  ''' </summary>
  Friend ReadOnly Property p_scdRectHeaderLine() As Rectangle
    Get
      Return New Rectangle(0, m_scdTop, m_treeParent.m_scPageWidth, m_scHeadHeight)
    End Get
  End Property


#End Region

#Region "Render flag"
  '/////////////////// Validation and render change
  Public Property p_bIsVallid() As Boolean Implements INodelistContainer.p_bIsVallid
    Get
      ' The flag is stored inverted: a set bit means invalid. The setter passes the same value on
      ' to the whole child rack.
      Return (m_NodeFlags And ENodeFlags.Invallid) = 0
    End Get
    Set(ByVal value As Boolean)
      If value Then
        m_NodeFlags = m_NodeFlags And Not (ENodeFlags.Invallid)
      Else
        m_NodeFlags = m_NodeFlags Or ENodeFlags.Invallid
      End If
      Nodes.p_bIsVallid = value
    End Set
  End Property
#End Region

#Region "node face"
  Friend Function GetScdRectFace() As Rectangle
    ' Face area: from past the handle column to the page width, one header high.
    Return New Rectangle(m_scdLeft + m_scFontHeight, _
                         m_scdTop, _
                         m_treeParent.m_scPageWidth - (m_scdLeft + m_scFontHeight), _
                         m_scHeadHeight)
  End Function

  Friend Function GetScsRectFace() As Rectangle
    Dim rectFace As Rectangle
    rectFace = GetScdRectFace()
    rectFace.Offset(m_treeParent.m_ptDataOffset)
    Return rectFace
  End Function
#End Region

#Region "lines"


  Friend Function GetScsRectSubListLines_Visible(ByVal ptData As Point) As Rectangle

    ' x is 0 and not offset, while y is the header bottom moved by ptData.
    Return New Rectangle(0, m_scdTop + Me.m_scHeadHeight + ptData.Y, _
            m_treeParent.m_scTotalPageWidth, m_scSubListHeight)
  End Function
#End Region
#End Region

#Region "actual rendering method"

  '//////////////////// Get top of line rect so that we can identify it with it's parents rack
  Public Function GetTopLineScd() As Integer
    ' Middle of the first text line; CInt rounds a half such as 9 / 2 = 4.5 to 4.
    Return m_scdTop + CInt(m_scFontHeight / 2)
  End Function

  ''' <summary>
  ''' Draws the header and then the children. A node whose rectangle misses the clip draws nothing;
  ''' if the clip ends above the node, it returns RanOffTheBottom.
  ''' </summary>
  Friend Function Render(ByVal ri As CRenderInfo) As ERowListRenderResult

    'if the node is off the visible page I randomly 
    'ask to return and conplitely bypasses the rest of the rendering
    'and the reset of tree traversal.

    '////// bounds
    Dim gIn As Graphics = ri.m_graphics
    Dim RowListRenderResult As ERowListRenderResult = ERowListRenderResult.OK

    Dim rectWholeNode As Rectangle
    rectWholeNode = GetScsRectWholeNode(m_treeParent.m_ptDataOffset)

    If ri.m_scsClip.IntersectsWith(rectWholeNode) Then
      '///// visible info
      Dim BackgroundStatus As EBackgroundStatus
      Dim bIsExpanded, bContentVisible As Boolean
      Dim brushBack, brushHandleFace, brushLabel As Brush
      Dim rectExpander As Rectangle
      Dim ExpansionState As FNodeFlags
      Dim HeaderSelectionType As EHeaderSelectionType
      Dim penDarkFore, penFore, penHandleFore As Pen
      Dim ptExpanderCentre As Point
      Dim riSelected, riChild As CRenderInfo
      Dim scM As Integer

      ' Header face box in screen space, used to decide whether the face itself needs drawing.
      Dim rectNode As New Rectangle(m_scdLeft + m_treeParent.m_ptDataOffset.X, _
                               m_scdTop + m_treeParent.m_ptDataOffset.Y, _
                               m_scWidth, _
                               m_scHeadHeight)
      riChild = New CRenderInfo(ri)

      '// Set a child pointer if the current caret is on a subnode of this node
      'This enables the node to retain its insert making on the line below its end.
      If m_treeParent.p_nodeCaretAt IsNot Nothing AndAlso _
        m_treeParent.p_nodeCaretAt.p_nodeParent Is Me Then

        ' Marks the child list as holding the caret, so the children render with the occupied-list
        ' pen.
        riChild.m_SubListOccupied = EOccupiedList.Yes
      End If

      Dim scFontHeight As Integer
      Dim SelectedState As ESelectedState

      '////// Check if my header line is selected
      Dim ContentSelectionPartA As CSelectionPart
      Dim ContentSelectionTraverseA As CSelectionTraverse = Nothing
      ContentSelectionPartA = Nothing
      HeaderSelectionType = EHeaderSelectionType.NotSelected
      ' The header selection is looked up only until a header reports After. From then on ri and
      ' riChild are marked post-selection and the traverse is dropped. ri is modified in place, so
      ' later use of the same render info sees the change.
      If ri.m_PostSelection = EPostSelection.No And ri.m_SelectionTraverse IsNot Nothing Then

        HeaderSelectionType = _
          ri.m_SelectionTraverse.GetHeaderSelection(Me, ContentSelectionTraverseA, ContentSelectionPartA)
        If _
          HeaderSelectionType _
            = EHeaderSelectionType.After Then
          ri.m_PostSelection = EPostSelection.Yes
          riChild.m_PostSelection = EPostSelection.Yes
          riChild.m_SelectionTraverse = Nothing
        End If

      End If
      ' Children continue with the content traverse from the lookup, which is Nothing when no
      ' lookup happened.
      riChild.m_SelectionTraverse = ContentSelectionTraverseA

      '////// set up states based on content selected and not show expanded mode
      bIsExpanded = Me.IsExpanded
      scFontHeight = Me.m_scFontHeight
      BackgroundStatus = ri.m_BackgroundStatus

      '////// set up draw colors for face and line
      SelectedState = ESelectedState.None
      ' A whole-node selection, or any background inherited from the parent, highlights this
      ' header. The selected look then depends on the tree having focus and not hiding selection.
      If (HeaderSelectionType = EHeaderSelectionType.WholeNode _
      Or BackgroundStatus <> EBackgroundStatus.Empty _
      ) Then
        BackgroundStatus = EBackgroundStatus.Highlighted
        riChild.m_BackgroundStatus = EBackgroundStatus.Filled
        If m_treeParent.Focused And Not (m_treeParent.HideSelection) Then
          SelectedState = ESelectedState.Selected
        Else
          SelectedState = ESelectedState.SelectedOff
        End If
        riChild.m_BackgroundStatus = EBackgroundStatus.Highlighted
      End If

      '////// color and brush selections
      brushBack = p_treeParent.p_brushBack(SelectedState)
      ' Reads the tree's default indexed property with the selected state.
      brushHandleFace = p_treeParent(SelectedState)

      penHandleFore = p_treeParent.p_penFore(SelectedState, ri.m_SubListOccupied)
      penDarkFore = p_treeParent.p_penDarkFore(SelectedState)
      penFore = p_treeParent.p_penFore(SelectedState, ri.m_SubListOccupied)
      brushLabel = p_treeParent.p_brushLabel(SelectedState)

      bContentVisible = ri.m_scsClip.IntersectsWith(rectNode)

      '////// draw line if this is the selected node
      If ri.m_BackgroundStatus <> EBackgroundStatus.Highlighted Then
        ' Only whole-node selection is painted here: a blue header row and, when expanded, a
        ' gradient over the child area. The other selection types are drawn by the blocks.
        Select Case HeaderSelectionType
          Case EHeaderSelectionType.After
          Case EHeaderSelectionType.PartialContent
          Case EHeaderSelectionType.WholeContent
          Case EHeaderSelectionType.WholeNode
            gIn.FillRectangle(Brushes.RoyalBlue, GetScsRectHeaderLine_Total())
            If p_bIsExpanded Then
              Dim brushSubList As LinearGradientBrush
              Dim rectSubList As Rectangle = GetScsRectSubListLines_Visible(m_treeParent.m_ptDataOffset)
              brushSubList = New LinearGradientBrush(rectSubList, Color.RoyalBlue, Color.LightBlue, LinearGradientMode.Vertical)
              gIn.FillRectangle(brushSubList, rectSubList)
              brushSubList.Dispose()
              gIn.DrawLine(Pens.RoyalBlue, rectSubList.X, rectSubList.Y, rectSubList.Right, rectSubList.Top)
            End If
            riChild.m_BackgroundStatus = EBackgroundStatus.Highlighted
            riSelected = riChild
        End Select
      End If

      '////// draw handle on left kar
      ExpansionState = p_ExpansionState
      scM = 0
      rectExpander = GetScsRectSmallExpander(scM)
      ptExpanderCentre = New Point(rectExpander.X + scM, rectExpander.Y + scM)
      ' Expandable nodes with expanders shown get a boxed minus, plus a vertical bar when closed.
      ' Everything else gets a small square a quarter of the expander's size: a width of 12 gives
      ' a 3 by 3 square moved in by 3.
      If p_ExpansionState <> FNodeFlags.None And ri.m_bShowExpanders And bContentVisible Then
        Dim scCross As Integer
        Dim rectBox As New Rectangle(rectExpander.X, rectExpander.Y, rectExpander.Width - 1, rectExpander.Height - 1)
        If BackgroundStatus = EBackgroundStatus.Empty Then
          Dim brushExpander As New LinearGradientBrush(rectBox, Color.White, Color.LightBlue, LinearGradientMode.BackwardDiagonal)
          gIn.FillRectangle(brushExpander, rectBox)
          brushExpander.Dispose()
        End If
        gIn.DrawRectangle(penHandleFore, rectBox)
        scCross = CInt(rectExpander.Width / 4)
        gIn.DrawLine(penDarkFore, ptExpanderCentre.X - scCross, ptExpanderCentre.Y, ptExpanderCentre.X + scCross, ptExpanderCentre.Y)
        If ExpansionState <> FNodeFlags.Open Then
          gIn.DrawLine(penDarkFore, ptExpanderCentre.X, ptExpanderCentre.Y - scCross, ptExpanderCentre.X, ptExpanderCentre.Y + scCross)
        End If
      Else
        Dim dHalf, dQuarter As Double
        Dim dWidth As Double = rectExpander.Width
        dHalf = rectExpander.Width / 2
        dQuarter = rectExpander.Width / 4
        rectExpander.Width = CInt(dQuarter)
        rectExpander.Height = CInt(dQuarter)
        rectExpander.X += CInt(dQuarter)
        rectExpander.Y += CInt(dQuarter)
        gIn.DrawRectangle(penHandleFore, rectExpander)
      End If

      '////// Face rendering
      If bContentVisible Then
        Dim bFirstRow As Boolean
        Dim scdBlockTop As Double

        Dim friFace As New CFaceRenderInfo
        friFace.m_graphics = ri.m_graphics
        friFace.m_iNetScale = ri.m_iNetScale
        friFace.m_BackgroundStatus = BackgroundStatus
        friFace.m_RenderDest = ri.m_RenderDest

        friFace.m_tree = Me.m_treeParent
        friFace.m_nodeRendering = Me

        Dim ptBlock As Point
        Dim scLineHeight, ixForBlock As Integer
        Dim RectFaceScs As Rectangle
        Dim ixRowSelectBarOffset As Integer

        '////// content selection zone
        Dim ContentSelectionPart As ESelectionPart = ESelectionPart.None

        ' The far-off start and end values mark the whole face as selected. The 100000 margin from
        ' the Int32 limits leaves room for the per-block subtractions at the end of the loop
        ' below.
        If HeaderSelectionType = EHeaderSelectionType.WholeContent Then
          friFace.beSelectRelStart = Int32.MinValue + 100000
          friFace.beSelectRelEnd = Int32.MaxValue - 100000

        ElseIf ContentSelectionPartA IsNot Nothing Then

          ContentSelectionPart = ContentSelectionPartA.m_SelectionPart

          ' ContentAll sets only the end and keeps friFace's default start; the other parts take
          ' the selection's top and bottom positions.
          Select Case ContentSelectionPart

            Case ESelectionPart.ContentAll
              friFace.beSelectRelEnd = Int32.MaxValue - 100000

            Case ESelectionPart.ContentStart
              friFace.beSelectRelStart = ContentSelectionPartA.m_exactTop
              friFace.beSelectRelEnd = Int32.MaxValue - 100000

            Case ESelectionPart.ContentEnd
              friFace.beSelectRelStart = Int32.MinValue + 100000
              friFace.beSelectRelEnd = ContentSelectionPartA.m_exactBottom

            Case ESelectionPart.ContentBoth
              friFace.beSelectRelStart = ContentSelectionPartA.m_exactTop
              friFace.beSelectRelEnd = ContentSelectionPartA.m_exactBottom

          End Select
        End If

        '////// blocks
        RectFaceScs = GetScsRectFace()

        ' Blocks are drawn from the face's top-left corner, moving right along a line and down at
        ' each line end.
        ptBlock = RectFaceScs.Location
        bFirstRow = True
        scdBlockTop = ptBlock.Y
        scLineHeight = modScale.GetFont(friFace.m_iNetScale).m_scFontHeight
        ixForBlock = 0

        '//draw flags
        ixRowSelectBarOffset = CInt(m_scFontHeight / 5)
        ' The selection bounds are moved by each block's length, so a start below 0 with an end at
        ' or above 0 means the current block begins inside the selection. With start 3, end 10 and
        ' block lengths 5 and 6, the second block sees start -2 and end 5. A first block in that
        ' state gets a blue bar left of its row.
        For Each b In Me.m_zBlocks(0)
          bFirstRow = False
          '////// is it1st on line
          If b.p_bIsFirstOnLine Then
            If friFace.beSelectRelStart < 0 _
            AndAlso friFace.beSelectRelEnd >= 0 Then
              friFace.m_graphics.FillRectangle(Brushes.Blue, New Rectangle(ptBlock.X - ixRowSelectBarOffset, ptBlock.Y, ixRowSelectBarOffset, scLineHeight))
              ixForBlock = ptBlock.X
            End If
          End If

          b.Render(friFace, RectFaceScs, ptBlock)

          ' At the end of a line x goes back to the face's left edge and y moves down by the line
          ' height, with a second bar drawn where the selection carries on past this block.
          If b.p_bIsLastOnLine Then
            ptBlock.X = RectFaceScs.Location.X
            scdBlockTop += b.p_scLineHeight
            ptBlock.Y = scdBlockTop
            If ixForBlock <> ptBlock.X Then
              If _
                friFace.beSelectRelStart <= b.p_exactLen _
                AndAlso friFace.beSelectRelEnd > b.p_exactLen _
                 Then
                friFace.m_graphics.FillRectangle(Brushes.Blue, New Rectangle(ptBlock, New Size(ixRowSelectBarOffset, scLineHeight)))
              End If
            End If
          End If
          friFace.beSelectRelStart -= b.p_exactLen
          friFace.beSelectRelEnd -= b.p_exactLen
        Next

      End If

      '////////// sub list, visible
      If p_bIsExpanded Then
        ' The children render with the derived render info, and their result becomes this node's
        ' result.
        RowListRenderResult = Nodes.Render(riChild)
      End If

    Else
      'if bottom of node has gone off the screen
      If ri.m_scsClip.Bottom < p_scsTop Then
        RowListRenderResult = ERowListRenderResult.RanOffTheBottom
      End If
    End If

    Return RowListRenderResult
  End Function
#End Region

#End Region

#Region "dynamic position scanning"

  ''' <summary>
  ''' Builds the index path from the root and stores the offset in its innermost level.
  ''' </summary>
  Friend Function MakeEndPoint(ByVal beOffset As Integer) As CEndPoint
    Dim EndPointStack As CEndPoint
    EndPointStack = MakeEndPointStack()
    If EndPointStack IsNot Nothing Then
      Dim EndPointLast As CEndPoint
      EndPointLast = EndPointStack.p_epLast
      EndPointLast.m_beOffset = beOffset

    End If
    Return EndPointStack
  End Function

  ''' <summary>
  ''' Recurses up to the root, which makes the first level with its own index; each deeper node adds
  ''' a sub-level with its index. A node at index 2 under a root node at index 0 gives the path 0
  ''' then 2.
  ''' </summary>
  Public Function MakeEndPointStack() As CEndPoint
    Dim ep, lastEp As CEndPoint
    If m_nodeParent IsNot Nothing Then
      ep = m_nodeParent.MakeEndPointStack
      'Add level
      lastEp = ep.p_epLast
      lastEp.m_epSub = New CEndPoint
      lastEp.m_epSub.m_indexAt = p_index
      Return ep
    Else
      'Make level
      Dim epStack As New CEndPoint
      epStack.m_indexAt = p_index
      Return epStack
    End If
  End Function


  Public ReadOnly Property p_beFaceLast() As Integer
    Get
      ' -1 before any layout, otherwise at least 0, since a laid-out face length is at least 1.
      Return m_exactFaceLen - 1
    End Get
  End Property

#Region "sized and nonsized stuff"

  ''' <summary>
  ''' y is first clamped into the node. The lines are then walked, keeping each line's top and
  ''' height, and on the line holding y the blocks are scanned left to right. A block that holds the
  ''' point measures the exact position and sets ActualBlockHit to Yes; passing the last block of
  ''' the line gives its end, and x left of the face at a line start stops at the line start.
  ''' </summary>
  Public Function GetBeFromScPoint(ByVal scdPt As Point, ByRef scdBlock As Rectangle, _
                                   Optional ByRef ActualBlockHit As EActualBlockHit = EActualBlockHit.Unkown _
                                   ) As Integer
    Dim bNodeChanged As Boolean = False
    If scdPt.Y < m_scdTop Then
      ' The bottom includes the children while expanded, so y over the child area is not clamped,
      ' matches no line, and adds up the lengths of all blocks.
      scdPt.Y = m_scdTop
      bNodeChanged = True
    ElseIf scdPt.Y > p_scdBottom Then
      scdPt.Y = p_scdBottom - 1
      bNodeChanged = True
    End If

    '///////////////////////////////////////
    '/////////////////////////////////////// detect positioned blockxb that contains point
    '//then extrapolate best position
    ActualBlockHit = EActualBlockHit.No
    Dim be As Integer = 0
    Dim rectFace As Rectangle
    rectFace = GetScdRectFace()
    Dim bFirstBlockInNode As Boolean = True

    Dim iBlockHeight As Integer
    scdBlock.Height = m_scFontHeight
    scdBlock.X = rectFace.Location.X
    scdBlock.Y = rectFace.Location.Y
    Dim dBlockTop As Double = rectFace.Location.Y
    Dim bScdInLine As Boolean = False


    For Each b In Me(0)
      If b.p_bIsFirstOnLine Then
        If Not bFirstBlockInNode Then
          If bScdInLine Then
            bScdInLine = False
            Exit For
          Else
            scdBlock.X = rectFace.Location.X
            'if first block is multi-line do not update ibheight
            dBlockTop += iBlockHeight
            scdBlock.Y = dBlockTop
          End If
        End If

        iBlockHeight = b.p_scLineHeight
        scdBlock.Height = iBlockHeight
      End If

      '####MULTILINE BLOCK
      'Case 1 we are in the right line and on the block
      '     2 we are in the right line but right of the block           =go down to last block map left of block
      '                                                   that is on the same line as us
      '     3 we are in the left block but not in the right line
      If b.p_bIsFirstOnLine Then
        ' Both ends are inclusive, so a y exactly on the border between two lines matches the
        ' upper line first.
        bScdInLine = scdPt.Y >= scdBlock.Y And scdPt.Y <= scdBlock.Y + iBlockHeight
      End If
      If bScdInLine Then
        If b.p_bIsFirstOnLine And scdPt.X <= rectFace.Location.X Then
          bScdInLine = False
          Exit For
        End If
        scdBlock.Width = b.p_scWidth
        'Case 1 or 2
        If scdBlock.Contains(scdPt) Then
          'Point found in line an block
          ActualBlockHit = EActualBlockHit.Yes
          be += b.GetBeFromScOffset(m_treeParent.m_graphicsAdhoc, _
                                            scdPt.X - scdBlock.X, m_treeParent.m_RenderDest)
          bScdInLine = False
          Exit For
        Else
          'Case 2
          'we are on the right line but right of the block
          If b.p_bIsLastOnLine Then
            be += b.p_exactLen - 1
            Exit For
          End If
          be += b.p_exactLen
          scdBlock.X += b.p_scWidth

        End If
      Else
        be += b.p_exactLen
      End If
      bFirstBlockInNode = False
    Next

    Return be
  End Function

#End Region

#Region "next and destination based Endpoint versions"

  Public Function GetEndPoint(ByVal be As Integer) As CEndPoint
    Dim EndPointStack As CEndPoint
    EndPointStack = MakeEndPointStack()
    ' The offset goes into the innermost level of the index path built from the root.
    EndPointStack.p_epLast.m_beOffset = be
    Return EndPointStack
  End Function
  ''' <summary>
  ''' Above the face gives position 0, below the header gives the last face position, and anything
  ''' between is hit-tested.
  ''' </summary>
  Public Function GetEndPoint(ByVal scdPt As Point) As CEndPoint
    Dim be As Integer = 0
    Dim rectFace As Rectangle
    rectFace = GetScdRectFace()

    'x is not coordinate sensitive because sized node only
    If scdPt.Y <= rectFace.Top Then
      be = 0
    ElseIf scdPt.Y > rectFace.Bottom Then
      be = p_beFaceLast
    Else
      Dim scdBlock As New Rectangle
      be = GetBeFromScPoint(scdPt, scdBlock)
    End If
    Return GetEndPoint(be)
  End Function
#End Region

#End Region


#Region "node expansion"

  Public Sub Init()
    ' Called from the constructor, so every node starts with an empty child rack.
    m_RackOfNodes = New CRackOfNodes(Me)
  End Sub

  '//////////// ForceTotalExpansion
  Public Sub ForceTotalExpansion()
    ' Sets the forced flag, fills the child rack and repeats down the whole subtree.
    If p_bIsExpandable Then
      p_bForcedExpansion = True
      Nodes.EnsureSubListPopulation()
      Nodes.ForceTotalExpansion()
    End If
  End Sub

  '/////////////////////////  state
  Public Property p_bIsExpanded() As Boolean
    Get
      ' True only with child notes and either the note's flag or the forced flag. The setter
      ' writes only the note's flag, so a forced node still reads as expanded after being set to
      ' False, though its rack is cleared.
      Return p_bExpandable And (Me.m_noteBoundTo.m_bIsExpanded Or p_bForcedExpansion)
    End Get
    Set(ByVal value As Boolean)
      Me.m_noteBoundTo.m_bIsExpanded = value
      If value = False Then
        m_RackOfNodes.Clear()
      End If
    End Set
  End Property
#End Region

  ''' <summary>
  ''' Init runs first, so the child rack exists before the note is bound.
  ''' </summary>
  Public Sub New(ByVal note As CNote)
    Init()
    Me.m_noteBoundTo = note
  End Sub

  Public ReadOnly Property p_sKey() As String
    Get
      Return m_sKey
    End Get
  End Property

  Public ReadOnly Property p_rnNodes() As CRackOfNodes
    Get
      Return m_RackOfNodes
    End Get
  End Property

  ''' <summary>
  ''' -1 here; subclasses override it to supply an image index.
  ''' </summary>
  Public Overridable ReadOnly Property p_iImg() As Integer

    Get
      Return -1
    End Get
  End Property


  '// innate colors and font settings
  Public Overridable ReadOnly Property p_colorBackground() As Color
    Get
      Return Color.White
    End Get
  End Property

  Public Overridable ReadOnly Property p_colorForeground() As Color
    Get
      Return Color.Black
    End Get
  End Property

#Region "Parents"



#Region "      Direct parents"
  ''' <summary>
  ''' Set only from Event_NodeAdded when a parent rack takes this node in.
  ''' </summary>
  Friend Property p_nodeParent() As CNode
    Get
      Return m_nodeParent
    End Get
    Private Set(ByVal value As CNode)
      m_nodeParent = value
    End Set
  End Property

  ''' <summary>
  ''' A change is passed down recursively, so every existing descendant points at the same tree.
  ''' </summary>
  Friend Property p_treeParent() As CTree
    Get
      Return m_treeParent
    End Get
    Set(ByVal value As CTree)
      If m_treeParent IsNot value Then
        '#### feb hack to fix the incredibly dumb business about nodes holding the content name in a user controy
        '#### and not in the tree
        m_treeParent = value
        For Each nd As CNode In Me.Nodes
          nd.p_treeParent = value
        Next
      End If
    End Set
  End Property

#End Region

#Region "   Grandparents etc"


  ''' <summary>
  ''' The rack holding this node: the parent node's children, or the tree's root rack for a
  ''' root-level node, or Nothing when detached.
  ''' </summary>
  Friend ReadOnly Property p_rnParent() As CRackOfNodes
    Get
      If m_nodeParent IsNot Nothing Then
        Return m_nodeParent.Nodes
      Else
        If m_treeParent IsNot Nothing Then
          Return m_treeParent.Nodes
        Else
          Return Nothing
        End If
      End If
    End Get
  End Property
#End Region

#End Region

#Region "Node list access "

#Region "sub list w/o usefull node methods"
  Public ReadOnly Property p_rnSubNodes() As CRackOfNodes
    Get
      Return m_RackOfNodes
    End Get
  End Property
#End Region

#Region "Events emitted to parents"

  ''' <summary>
  ''' An emptied child rack makes the node collapse, then the tree is told that its size changed.
  ''' </summary>
  Public Sub Event_ListChangedSize()
    Dim treeParent As CTree
    treeParent = p_treeParent

    If m_RackOfNodes.Count = 0 Then
      'CANNOT ALLOW CODE ON COLLAPSE TO GENERATE ERROR!!!
      IsExpanded = False
    End If
    If treeParent IsNot Nothing Then
      treeParent.Event_NodeTreeChangedSize()
    End If
  End Sub

  ''' <summary>
  ''' The new child is given this node as parent and this node's tree, which spreads through its
  ''' subtree before the size change is raised.
  ''' </summary>
  Public Sub Event_NodeAdded(ByVal Node As CNode) Implements INodelistContainer.Event_NodeAdded
    Node.p_nodeParent = Me
    Node.p_treeParent = p_treeParent

    Event_ListChangedSize()

  End Sub

  ''' <summary>
  ''' The tree drops any selection of the removed node before it is detached from the tree; its
  ''' parent-node link is left as it was.
  ''' </summary>
  Public Sub Event_NodeRemoved(ByVal Node As CNode) Implements INodelistContainer.Event_NodeRemoved
    m_treeParent.EnsureNodeIsnotSelected(Node)
    Node.p_treeParent = Nothing
    Event_ListChangedSize()
    'Will react to state in screen object
  End Sub

  '//////////////////////
  '////////////////////// Cleared list
  Public Sub Event_SubNodesCleared() Implements INodelistContainer.Event_SubNodesCleared

    Event_ListChangedSize()

  End Sub

  ''' <summary>
  ''' Record layout: a short marker, an Int32 count, then each child's record in rack order.
  ''' </summary>
  Friend Shared Sub WriteNodeListToDisk(ByVal nodes As CRackOfNodes, ByVal bw As IO.BinaryWriter)
    bw.Write(CShort(0))
    bw.Write(nodes.Count)
    Dim n As CNode
    For Each n In nodes
      n.WriteToBw(bw)
    Next
  End Sub

  ''' <summary>
  ''' A short marker, the key as a length-prefixed string, the expansion flag, then the child list
  ''' written recursively from the nodes in the rack.
  ''' </summary>
  Public Sub WriteToBw(ByVal bw As IO.BinaryWriter)
    bw.Write(CShort(4))
    bw.Write(m_sKey)
    bw.Write((IsExpanded))
    WriteNodeListToDisk(Nodes, bw)
  End Sub

  Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, _
                           ByVal context As System.Runtime.Serialization.StreamingContext) _
                           Implements System.Runtime.Serialization.ISerializable.GetObjectData
    '/// Process the local repository
    Dim iRtnType As Integer = 0
    ' The subtree is written to memory first. GetBuffer hands back the stream's internal array,
    ' whose length can exceed the bytes written.
    Dim ms As New System.IO.MemoryStream()
    Dim bw As New System.IO.BinaryWriter(ms)
    WriteToBw(bw)

    '//  append ibinary stream into ISerializable package bound for object stream
    Dim abData As Byte()
    abData = ms.GetBuffer()
    info.AddValue("binary", abData)

  End Sub

  ''' <summary>
  ''' Explicit interface member that exposes the tree under the interface's property name without
  ''' clashing with p_treeParent.
  ''' </summary>
  Private ReadOnly Property p_treeParent1() As CTree Implements INodelistContainer.p_treeParent
    Get
      Return m_treeParent
    End Get
  End Property
#End Region


#End Region

  Public ReadOnly Property p_zNotes() As CRackOfNotes Implements INodelistContainer.p_zNotes
    Get
      ' Child notes of the bound note, exposed through the interface.
      Return m_noteBoundTo.Notes
    End Get
  End Property

  Public ReadOnly Property p_Nodes() As CRackOfNodes Implements INodelistContainer.p_Nodes
    Get
      Return Nodes
    End Get
  End Property


  '///////////////// random name to define mother nodes
  Public ReadOnly Property p_skeySoleReqiredNode() As String Implements INodelistContainer.p_skeySoleReqiredNode
    Get
      Return ""
    End Get
  End Property
End Class
End Namespace
