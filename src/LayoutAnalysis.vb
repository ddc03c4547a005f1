' Estimates which cubes and entity axes a layout can use, and how large and how well matched each
' block's cube read would be. GetSem is the hub. It builds entity lists from the layout, the
' client filters (selections, pages, active counts) and the references, then calls GetSemBlock for
' each block. GetSemBlock scores every version of the block's cube with SetScoreVer and picks one.
' GetSem turns each chosen version into sizes, a ratio, a histogram value and a traffic light, and
' folds them into a layout-wide entry under Guid.Empty. The lists are shared by reference:
' GetSemBlock and SetScoreVer grow or shrink the caller's lists, so the order in which blocks are
' scored affects later blocks, and KeepPrimaryEnts trims the lists between steps.
Imports BoardSharedStructures
Imports BoardUtilities

''' <summary>
''' Holds no fields; all state moves through parameters, several of them lists that the callees
''' change in place.
''' </summary>
Public Class LayoutAnalysis

    ''' <summary>
    ''' For a layout with no blocks, returns the cubes having at least one version whose dimensions
    ''' reach every layout entity. A layout with blocks gets every cube in DD.CubesWithVariations,
    ''' unfiltered. A dimension reaches a layout entity when the indices match, when it equals the
    ''' layout entity's original or replicated index, or when the layout entity is listed in the
    ''' dimension's MoreAggregate within the same tree.
    ''' </summary>
    Public Shared Function GetLayoutCubes(DD As DataDictionary, CoreLay As CoreLayout) As List(Of Cube)
        Dim LayoutCubes As New List(Of Cube)

        If CoreLay.Blocks.Count = 0 Then
            For Each MyCube In DD.CubesWithVariations
                For Each Ver In MyCube.Version
                    ' A set of layout entity indices, so several dimensions reaching the same
                    ' layout entity count once.
                    Dim EntsInView As New HashSet(Of Integer)

                    For Each CubeDim In Ver.Dimensions
                        Dim thisEnt = DD.GetEntity(CubeDim.EntityIdx)

                        For Each CoreEntIdx As Integer In CoreLay.AllEntities
                            Dim thisLayEnt = DD.GetEntity(CoreEntIdx)

                            ' A direct match, or the dimension equals the layout entity's original
                            ' or replicated index.
                            If thisEnt.Idx = thisLayEnt.Idx Then
                                EntsInView.Add(CoreEntIdx)
                            ElseIf thisEnt.Idx = thisLayEnt.IdxOriginal Then
                                EntsInView.Add(CoreEntIdx)
                            ElseIf thisEnt.Idx = thisLayEnt.IdxReplicated Then
                                EntsInView.Add(CoreEntIdx)
                            Else
                                ' A layout entity without a tree (Tree 0) can only be reached by
                                ' the index matches above.
                                If thisLayEnt.Tree = 0 Then
                                    Continue For
                                Else
                                    Dim WasFound As Boolean = False
                                    If thisEnt.Tree = thisLayEnt.Tree Then
                                        ' Reached by aggregation: the layout entity is a coarser
                                        ' level listed in the dimension's MoreAggregate, so the
                                        ' version can roll up to it.
                                        For Each CoreEntUpper In thisEnt.MoreAggregate
                                            If CoreEntUpper.Idx = thisLayEnt.Idx Then
                                                EntsInView.Add(CoreEntIdx)
                                                WasFound = True
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    ' With replication in the dictionary, the dimension entity is
                                    ' swapped for its original (checked first) or else its
                                    ' replicated entity, and the aggregation test is tried once
                                    ' more; thisEnt stays swapped for the remaining layout
                                    ' entities of this dimension.
                                    If WasFound = False And DD.HasReplication Then
                                        If thisEnt.IdxOriginal > 0 Then
                                            thisEnt = DD.GetEntity(thisEnt.IdxOriginal)
                                        ElseIf thisEnt.IdxReplicated > 0 Then
                                            thisEnt = DD.GetEntity(thisEnt.IdxReplicated)
                                        End If
                                        If thisEnt.Tree = thisLayEnt.Tree Then
                                            For Each CoreEntUpper In thisEnt.MoreAggregate
                                                If CoreEntUpper.Idx = thisLayEnt.Idx Then
                                                    EntsInView.Add(CoreEntIdx)
                                                    WasFound = True
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Next
                    ' The count is of distinct layout entities met by some dimension. With no
                    ' layout entities every cube passes.
                    If EntsInView.Count >= CoreLay.AllEntities.Count Then
                        LayoutCubes.Add(MyCube)
                        ' One qualifying version is enough; leaving the version loop adds the cube
                        ' only once.
                        Exit For
                    End If
                Next
            Next
        Else
            ' With blocks present nothing is filtered here; GetSemBlock later resolves each
            ' block's cube by name.
            For Each MyCube In DD.CubesWithVariations
                LayoutCubes.Add(MyCube)
            Next
        End If
        Return LayoutCubes
    End Function

    ''' <summary>
    ''' Collects entity indices usable as analysis axes. Each candidate must be enabled and have
    ''' AllowUserView, but IsDataFlow lifts the AllowUserView check. For each Infocube block naming
    ''' a cube, every dimension entity of every version of each cube with that name qualifies. So do
    ''' its original and replicated entities and, for tree entities, each MoreAggregate entity with
    ''' its own original and replica.
    ''' </summary>
    Public Shared Function GetLayoutAxes(DD As DataDictionary, CoreLay As CoreLayout, IsDataFlow As Boolean) As HashSet(Of Integer)
        Dim AnalysisAxes As New HashSet(Of Integer)

        ' A layout without blocks is not narrowed by cube: every enabled entity qualifies,
        ' whatever its AllowUserView.
        If CoreLay.Blocks.Count = 0 Then
            For Each Ent As Entity In DD.Entities.Values
                If Ent.Enabled Then
                    AnalysisAxes.Add(Ent.Idx)
                End If
            Next
        Else
            ' Only Infocube blocks with a non-empty CubeName contribute; other block types add no
            ' axes.
            For Each BlockID In CoreLay.Blocks.Keys
                If CoreLay.Blocks(BlockID).BlockType = BlockType.Infocube Then
                    Dim TypeBlk = DirectCast(CoreLay.Blocks(BlockID), InfocubeBlock)
                    If Not String.IsNullOrEmpty(TypeBlk.CubeName) Then
                        ' There is no early exit, so if several entries share the name, all of
                        ' them contribute axes.
                        For ThisCube = 0 To DD.CubesWithVariations.Count - 1
                            If DD.CubesWithVariations(ThisCube).Name = TypeBlk.CubeName Then
                                Dim ThisCubeVariants = DD.CubesWithVariations(ThisCube)
                                ' prende gli assi di tutte le varianti del cubo - Kind Of OFW - estrae gli assi da tutte le versioni
                                For Each CubeVer In ThisCubeVariants.Version
                                    For Each CubeDims In CubeVer.Dimensions
                                        Dim thisEnt = DD.Entities(CubeDims.EntityIdx)
                                        If Not AnalysisAxes.Contains(CubeDims.EntityIdx) AndAlso thisEnt.Enabled Then
                                            If thisEnt.AllowUserView OrElse IsDataFlow Then
                                                AnalysisAxes.Add(CubeDims.EntityIdx)
                                            End If
                                        End If
                                        ' this check is for O/R allow same dimension with different entity 
                                        If thisEnt.IdxOriginal > 0 AndAlso Not AnalysisAxes.Contains(thisEnt.IdxOriginal) AndAlso DD.Entities(thisEnt.IdxOriginal).Enabled Then
                                            If DD.Entities(thisEnt.IdxOriginal).AllowUserView OrElse IsDataFlow Then
                                                AnalysisAxes.Add(thisEnt.IdxOriginal)
                                            End If
                                        End If
                                        ' this check is for Replication allow same dimension with different entity 
                                        If thisEnt.IdxReplicated > 0 AndAlso Not AnalysisAxes.Contains(thisEnt.IdxReplicated) AndAlso DD.Entities(thisEnt.IdxReplicated).Enabled Then
                                            If DD.Entities(thisEnt.IdxReplicated).AllowUserView OrElse IsDataFlow Then
                                                AnalysisAxes.Add(thisEnt.IdxReplicated)
                                            End If
                                        End If
                                        ' Tree entities also bring the coarser levels they can
                                        ' roll up to, since a version with the finer dimension can
                                        ' serve those axes.
                                        If thisEnt.Tree <> 0 Then
                                            For Each CoreEnt In thisEnt.MoreAggregate

                                                If Not AnalysisAxes.Contains(CoreEnt.Idx) AndAlso CoreEnt.Enabled Then
                                                    If CoreEnt.AllowUserView OrElse IsDataFlow Then
                                                        AnalysisAxes.Add(CoreEnt.Idx)
                                                    End If
                                                End If
                                                ' this is to get other Ent for multi original on reference dimension
                                                If CoreEnt.IdxOriginal > 0 AndAlso Not AnalysisAxes.Contains(CoreEnt.IdxOriginal) AndAlso DD.Entities(CoreEnt.IdxOriginal).Enabled Then
                                                    If DD.Entities(CoreEnt.IdxOriginal).AllowUserView OrElse IsDataFlow Then
                                                        AnalysisAxes.Add(CoreEnt.IdxOriginal)
                                                    End If
                                                End If
                                                ' this is to get other Ent for multi replicated on reference dimension
                                                If CoreEnt.IdxReplicated > 0 AndAlso Not AnalysisAxes.Contains(CoreEnt.IdxReplicated) AndAlso DD.Entities(CoreEnt.IdxReplicated).Enabled Then
                                                    If DD.Entities(CoreEnt.IdxReplicated).AllowUserView OrElse IsDataFlow Then
                                                        AnalysisAxes.Add(CoreEnt.IdxReplicated)
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next
                                Next
                            End If
                        Next
                    End If
                End If
            Next
        End If
        Return AnalysisAxes
    End Function

    Public Shared Function GetLayoutAnalysis(DD As DataDictionary, CoreLay As CoreLayout, HereFilters As ClientFilters, ATOtuners As List(Of Integer), TargetBlock As Block) As LayoutBlockParams
        ' The block goes to GetSem as its data-flow TargetBlock, with ThisBlock Nothing, so the
        ' layout-wide Guid.Empty entry is made. Nothing for a layout with no blocks.
        Dim LayoutBlockSem As Dictionary(Of Guid, LayoutBlockParams) = GetSem(DD, CoreLay, HereFilters, ATOtuners, Nothing, TargetBlock)
        If IsNothing(LayoutBlockSem) Then
            Return Nothing
        End If
        ' When ThisBlock is Nothing, GetSem always stores the summary under Guid.Empty before
        ' returning a dictionary, so this lookup finds it.
        Return LayoutBlockSem(Guid.Empty)
    End Function

    ''' <summary>
    ''' Keyed by block ID, plus Guid.Empty for the layout summary. A TargetBlock, when given,
    ''' is the data-flow target whose chosen version gives the layout entities. Nothing when
    ''' the layout has no blocks.
    ''' </summary>
    Public Shared Function GetLayoutAnalysisAll(DD As DataDictionary, CoreLay As CoreLayout, HereFilters As ClientFilters, ATOtuners As List(Of Integer), TargetBlock As Block) As Dictionary(Of Guid, LayoutBlockParams)
        Return GetSem(DD, CoreLay, HereFilters, ATOtuners, Nothing, TargetBlock)
    End Function

    ''' <summary>
    ''' Scores one block on its own. GetSem gets ThisBlock, so only that block's entry is made and
    ''' no Guid.Empty summary is returned. The result is Nothing when the layout has no blocks, when
    ''' the block is not an Infocube block or not among CoreLay.Blocks, or when its scoring throws.
    ''' </summary>
    Public Shared Function GetLayoutAnalysisBlock(DD As DataDictionary, CoreLay As CoreLayout, HereFilters As ClientFilters, ATOtuners As List(Of Integer), ThisBlock As Block) As LayoutBlockParams
        Dim LayoutBlockSem As Dictionary(Of Guid, LayoutBlockParams) = GetSem(DD, CoreLay, HereFilters, ATOtuners, ThisBlock)
        If Not IsNothing(LayoutBlockSem) AndAlso LayoutBlockSem.ContainsKey(ThisBlock.ID) Then
            Return LayoutBlockSem(ThisBlock.ID)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the per-block analysis and the layout summary. The order matters: first the layout
    ''' entity list is fixed, from the layout or from the data-flow target. Then single-valued axes,
    ''' page axes, the block's DetailBy, tuners and uncovered selections are gathered. Only then are
    ''' the blocks scored, because GetSemBlock reads these lists and changes some of them. With
    ''' ThisBlock set, only that block is scored.
    ''' </summary>
    Private Shared Function GetSem(DD As DataDictionary, CoreLay As CoreLayout, HereFilters As ClientFilters,
           ATOtuners As List(Of Integer), Optional ThisBlock As Block = Nothing, Optional TargetBlock As Block = Nothing) As Dictionary(Of Guid, LayoutBlockParams)

        Dim LayoutSem As New LayoutBlockParams
        ' LayoutSem starts at FaultInput; it is raised to Good once block entries exist, and each
        ' block can lower it again.
        LayoutSem.LayoutBlockTrafficLight = LayoutAnalysisTrafficLight.FaultInput
        LayoutSem.Logic = False

        If CoreLay.Blocks.Count = 0 Then
            Return Nothing
        End If

        ' Layout entities in play. The list grows as DetailBy entities and tuners are added and,
        ' for a data-flow target, the chosen version's dimensions.
        Dim tmpEntsLay As New List(Of Integer)
        ' nomi mutuati da layout.aspx.vb di v1
        Dim bfAxesPaginatedToGet As New List(Of Integer)
        ' Used only for the data-flow target call, where one empty list stands in for the check,
        ' single-valued and both page lists.
        Dim bfAxesToGet As New List(Of Integer) ' gli assi dimensionali da leggere 
        ' Entities outside the layout known to hold one value: one-item entities, active
        ' selections with a count of 1 and one-element references. SetScoreVer treats a dimension
        ' in this list as accounted for.
        Dim bfAxesActiveOneEvidence As New List(Of Integer)
        ' Page entities outside the layout narrowed to one element or to an active count of 1;
        ' they are merged into the axis pass and into the coverage check.
        Dim bfAxesMoreOneEvidence As New List(Of Integer)
        ' Other page entities outside the layout; handed to GetSemBlock as its page-to-selection
        ' list.
        Dim bfAxesAggBy As New List(Of Integer)

        Dim i As Integer
        Dim avgSiz1PivAsx As Long
        Dim AxesSizeRecord As Long, AxesItemNr1 As Long, AxesItemNr2 As Long
        Dim SelectedEntIdx As Integer

        ' The numeric part of the cube name after its first character, used in the FileName
        ' message.
        Dim MaxCubeIdxSelected As Short

        Dim CheckUseThisEnt As Entity
        Dim ThisSel As UserSelection
        Dim ThisIdx As Integer

        ' Without a target, the layout entities come from CoreLay.Entities, without duplicates.
        ' With a target, GetSemBlock scores the target's cube and appends the chosen version's
        ' dimensions to tmpEntsLay.
        If IsNothing(TargetBlock) Then
            For EntIdx As Integer = 0 To CoreLay.Entities.Count - 1
                If Not tmpEntsLay.Contains(CoreLay.Entities(EntIdx).EntityIdx) Then
                    tmpEntsLay.Add(CoreLay.Entities(EntIdx).EntityIdx)
                End If
            Next
        Else
            ' All the other lists are still empty here, so the target's scoring gets no selection
            ' pass, no page merging and no single-value credit.
            GetSemBlock(DD, CoreLay, HereFilters, ATOtuners, TargetBlock, LayoutSem, tmpEntsLay,
                        bfAxesPaginatedToGet, bfAxesToGet, bfAxesToGet, bfAxesToGet, bfAxesToGet,
                        AxesSizeRecord, True)
        End If

        ' this detects axes with one element
        ' preme BfAxesSingleElem()
        For Each CheckUseThisEnt In DD.Entities.Values
            ' An entity outside the layout whose ItemNumber is 1 is recorded as single-valued.
            If Not tmpEntsLay.Contains(CheckUseThisEnt.Idx) AndAlso CheckUseThisEnt.CoreEntity.ItemNumber = 1 Then

                If Not bfAxesActiveOneEvidence.Contains(CheckUseThisEnt.Idx) Then
                    bfAxesActiveOneEvidence.Add(CheckUseThisEnt.Idx)
                End If
            End If
        Next

        ' Active counts per entity for this database: an entity outside the layout whose active
        ' selection count is 1 is single-valued as well.
        If Not IsNothing(HereFilters.ActiveCountSelection(CoreLay.DatabaseName)) AndAlso HereFilters.ActiveCountSelection.Contains(CoreLay.DatabaseName) Then
            For Each CheckUseThisEnt In DD.Entities.Values
                If HereFilters.ActiveCountSelection(CoreLay.DatabaseName).Contains(CheckUseThisEnt.Idx) _
                    And Not tmpEntsLay.Contains(CheckUseThisEnt.Idx) _
                    AndAlso HereFilters.ActiveCountSelection(CoreLay.DatabaseName)(CheckUseThisEnt.Idx) = 1 _
                    AndAlso Not bfAxesActiveOneEvidence.Contains(CheckUseThisEnt.Idx) Then
                    bfAxesActiveOneEvidence.Add(CheckUseThisEnt.Idx)

                End If
            Next
        End If

        If Not IsNothing(CoreLay.References) AndAlso CoreLay.References.Count > 0 Then
            For Each ThisSel In CoreLay.References
                ' A reference restricted to one element makes its entity single-valued; membership
                ' in the layout is not checked here.
                If ThisSel.ElementsList.Count = 1 AndAlso
                    Not bfAxesActiveOneEvidence.Contains(ThisSel.EntityIdx) Then
                    bfAxesActiveOneEvidence.Add(ThisSel.EntityIdx)
                End If
            Next
        End If

        ' this detects pagination axis with one element and axes paginated
        If Not IsNothing(HereFilters.Pages(CoreLay.DatabaseName)) Then
            ' Page entities already in the layout are ignored. The rest go to
            ' bfAxesMoreOneEvidence when one element is paged or the active count is 1, and
            ' otherwise to bfAxesAggBy. Example: a page on some entity with three elements and an
            ' active count of 3 goes to bfAxesAggBy.
            For EntIdx As Integer = 0 To HereFilters.Pages(CoreLay.DatabaseName).Count - 1
                If Not tmpEntsLay.Contains(HereFilters.Pages(CoreLay.DatabaseName)(EntIdx).EntityIdx) Then
                    If HereFilters.Pages(CoreLay.DatabaseName)(EntIdx).ElementsList.Count = 1 Then
                        bfAxesMoreOneEvidence.Add(HereFilters.Pages(CoreLay.DatabaseName)(EntIdx).EntityIdx)
                    ElseIf Not IsNothing(HereFilters.ActiveCountSelection(CoreLay.DatabaseName)) Then
                        If HereFilters.ActiveCountSelection(CoreLay.DatabaseName)(HereFilters.Pages(CoreLay.DatabaseName)(EntIdx).EntityIdx) = 1 Then
                            bfAxesMoreOneEvidence.Add(HereFilters.Pages(CoreLay.DatabaseName)(EntIdx).EntityIdx)
                        Else
                            bfAxesAggBy.Add(HereFilters.Pages(CoreLay.DatabaseName)(EntIdx).EntityIdx)
                        End If
                    Else
                        bfAxesAggBy.Add(HereFilters.Pages(CoreLay.DatabaseName)(EntIdx).EntityIdx)
                    End If
                End If
            Next
        End If

        ' A single-block run puts that block's DetailBy entity among the layout entities before
        ' selections are checked against them.
        If Not IsNothing(ThisBlock) Then
            If ThisBlock.DetailByIdx > 0 AndAlso Not tmpEntsLay.Contains(ThisBlock.DetailByIdx) Then
                tmpEntsLay.Add(ThisBlock.DetailByIdx)
            End If

        End If

        ' Tuner entities join the layout entities, so selections on them are treated as covered.
        If Not IsNothing(ATOtuners) Then
            For Each iAtoTun In ATOtuners
                If Not tmpEntsLay.Contains(iAtoTun) Then
                    tmpEntsLay.Add(iAtoTun)
                End If
            Next
        End If

        ' Each selected entity that the layout cannot reach is recorded once in
        ' bfAxesPaginatedToGet, which becomes the selection pass list.
        If Not IsNothing(HereFilters.Selections(CoreLay.DatabaseName)) Then
            For EntIdx As Integer = 0 To HereFilters.Selections(CoreLay.DatabaseName).Count - 1

                SelectedEntIdx = HereFilters.Selections(CoreLay.DatabaseName)(EntIdx).EntityIdx
                Dim IsLayEnt As Boolean = tmpEntsLay.Contains(SelectedEntIdx)

                ' A selected tree entity still counts as covered when some layout entity in the
                ' same tree lists it in MoreAggregate, since the layout can roll up to it; the
                ' single-valued page entities are tried the same way next.
                If Not IsLayEnt AndAlso
                   DD.GetEntity(SelectedEntIdx).Tree > 0 Then

                    For c = 0 To tmpEntsLay.Count - 1
                        ThisIdx = tmpEntsLay(c)
                        ' se ha TREE 
                        If DD.GetEntity(SelectedEntIdx).Tree = DD.GetEntity(ThisIdx).Tree Then
                            For cc = 0 To DD.GetEntity(ThisIdx).MoreAggregate.Count - 1
                                If SelectedEntIdx = DD.GetEntity(ThisIdx).MoreAggregate(cc).Idx Then
                                    IsLayEnt = True
                                    Exit For
                                End If
                            Next
                            If IsLayEnt Then
                                Exit For
                            End If
                        End If

                    Next
                    If Not IsLayEnt Then
                        For c = 0 To bfAxesMoreOneEvidence.Count - 1
                            ThisIdx = bfAxesMoreOneEvidence(c)
                            ' se ha TREE 
                            If DD.GetEntity(SelectedEntIdx).Tree = DD.GetEntity(ThisIdx).Tree Then
                                For cc = 0 To DD.GetEntity(ThisIdx).MoreAggregate.Count - 1
                                    If SelectedEntIdx = DD.GetEntity(ThisIdx).MoreAggregate(cc).Idx Then
                                        IsLayEnt = True
                                        Exit For
                                    End If
                                Next
                                If IsLayEnt Then
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If

                If Not IsLayEnt And
                    Not bfAxesPaginatedToGet.Contains(SelectedEntIdx) Then
                    bfAxesPaginatedToGet.Add(SelectedEntIdx)
                End If
            Next
        End If


        ' nomi mutuati da layout.aspx.vb di v1
        Dim BiAxesActivePaginated As New List(Of Integer)(tmpEntsLay)
        ' this finalizes asxList1 and asxList2
        For Each EntPagIdx As Integer In bfAxesMoreOneEvidence
            If Not BiAxesActivePaginated.Contains(EntPagIdx) Then
                BiAxesActivePaginated.Add(EntPagIdx)
            End If
        Next
        ' BiAxesActivePaginated is the coverage check list: the layout entities plus the
        ' single-valued pages, trimmed to the finest level per tree. SetScoreVer removes each
        ' entity that any scored version covers, so whatever remains after all blocks have been
        ' scored is uncovered.
        KeepPrimaryEnts(DD, BiAxesActivePaginated)

        ' The count before any block is scored. If the list is still this size after a block, no
        ' block scored so far, that one included, has covered any entry.
        Dim maxEntCount As Integer = BiAxesActivePaginated.Count

        ' Identifies the block that is later forced to FaultInput.
        Dim oneBlockAnaBlockId As Guid = Guid.Empty
        ' Each block's own axis product, as GetSemBlock wrote it to AxesSizeRecord.
        Dim BlockSizeRecord As New Dictionary(Of Guid, Long)

        ' non faccio le analisi blocco per blocco, qui analizzo TUTTI i blocchi
        Dim LayoutBlockSem As New Dictionary(Of Guid, LayoutBlockParams)
        ' A full run stores the summary under Guid.Empty first and then scores every block in the
        ' order of CoreLay.Blocks.
        If IsNothing(ThisBlock) Then ' Analysis | Analysis per blocco
            LayoutBlockSem.Add(Guid.Empty, LayoutSem)
            For Each LayBlock As Block In CoreLay.Blocks.Values

                Dim oneBlockRow As LayoutBlockParams
                ' A block's DetailBy entity not yet in play joins the layout entities and the
                ' selection list, and the selection list is trimmed again; these additions stay in
                ' place for every later block.
                If LayBlock.DetailByIdx > 0 AndAlso Not tmpEntsLay.Contains(LayBlock.DetailByIdx) Then
                    tmpEntsLay.Add(LayBlock.DetailByIdx)
                    bfAxesPaginatedToGet.Add(LayBlock.DetailByIdx)
                    KeepPrimaryEnts(DD, bfAxesPaginatedToGet)
                End If
                ' asxLay passed ByRef Is augmented inside - asking dimensions to be included in calc
                oneBlockRow = GetSemBlock(DD, CoreLay, HereFilters, ATOtuners, LayBlock, LayoutSem,
                                     tmpEntsLay, bfAxesPaginatedToGet, BiAxesActivePaginated, bfAxesActiveOneEvidence, bfAxesMoreOneEvidence, bfAxesAggBy,
                                     AxesSizeRecord)
                ' Stored per block because each GetSemBlock call overwrites AxesSizeRecord, and
                ' the sizing loop below needs each block's own value.
                BlockSizeRecord(LayBlock.ID) = AxesSizeRecord

                ' 2020-11-05
                If LayBlock.Position = 0 And maxEntCount > 0 And BiAxesActivePaginated.Count = maxEntCount Then
                    oneBlockAnaBlockId = LayBlock.ID
                End If

                LayoutBlockSem.Add(LayBlock.ID, oneBlockRow)

            Next

        Else ' Do Analysis Block

            Dim oneBlockRow As LayoutBlockParams
            oneBlockRow = GetSemBlock(DD, CoreLay, HereFilters, ATOtuners, ThisBlock, LayoutSem,
                                     tmpEntsLay, bfAxesPaginatedToGet, BiAxesActivePaginated, bfAxesActiveOneEvidence, bfAxesMoreOneEvidence, bfAxesAggBy,
                                     AxesSizeRecord)
            ' A block that is not an Infocube block, or whose scoring fails, ends the single-block
            ' run with Nothing.
            If IsNothing(oneBlockRow) Then
                Return Nothing
            End If
            BlockSizeRecord(ThisBlock.ID) = AxesSizeRecord

            ' 2020-11-05
            If ThisBlock.Position = 0 And maxEntCount > 0 And BiAxesActivePaginated.Count = maxEntCount Then
                oneBlockAnaBlockId = ThisBlock.ID
            End If

            LayoutBlockSem.Add(ThisBlock.ID, oneBlockRow)
        End If


        If IsNothing(LayoutBlockSem) OrElse LayoutBlockSem.Count = 0 Then
            LayoutSem.LayoutBlockTrafficLight = LayoutAnalysisTrafficLight.FaultInput
            Return Nothing
        Else
            ' From here the layout light is Good, and it only moves to the lowest light value of
            ' any sized block.
            LayoutSem.LayoutBlockTrafficLight = LayoutAnalysisTrafficLight.Good
        End If

        ' Set once any block has a chosen version; without one, the summary stays at FaultInput.
        Dim bHaveBlockAnalysis As Boolean = False

        For Each ThisBlockId In LayoutBlockSem.Keys
            Dim ThisBlockSem = LayoutBlockSem(ThisBlockId)
            Dim ThisCubeVariants As Cube

            ' Analysis | Analysis per blocco

            If ThisBlockId = Guid.Empty Then
                ' Skipped: the summary entry itself, blocks that GetSemBlock rejected (Nothing)
                ' and blocks where no version was chosen.
                Continue For
            End If

            If IsNothing(ThisBlockSem) Then
                Continue For
            End If

            If IsNothing(ThisBlockSem.CubeVersion) Then
                Continue For
            End If
            Try
                ' 20201102
                bHaveBlockAnalysis = True
                AxesSizeRecord = BlockSizeRecord(ThisBlockId)

                ' maxEntCount is reused here as the chosen version's dimension count. Size is the
                ' full product of item counts, and SizeSelected multiplies, per axis, the smaller
                ' of the selection count and the page count.
                maxEntCount = ThisBlockSem.CubeVersion.Dimensions.Count
                ThisBlockSem.Size = 1
                ThisBlockSem.SizeSelected = 1
                ThisBlockSem.CubeDescription = maxEntCount.ToString & "D: " ' 20201201
                For d = 0 To maxEntCount - 1
                    i = ThisBlockSem.CubeVersion.Dimensions(d).EntityIdx
                    ThisBlockSem.CubeDescription = ThisBlockSem.CubeDescription & DD.Entities(i).Description & ", "

                    ThisBlockSem.Size *= DD.Entities(i).CoreEntity.ItemNumber
                    AxesItemNr1 = 0
                    Dim bIsOK As Boolean = False
                    ' The active selection count for this entity is used only when the database
                    ' has counts, the entity has one and there is at least one selection;
                    ' otherwise the full item count stands.
                    If IsNothing(HereFilters.ActiveCountSelection) Then
                        bIsOK = True
                    ElseIf Not HereFilters.ActiveCountSelection.ContainsKey(CoreLay.DatabaseName) OrElse IsNothing(HereFilters.ActiveCountSelection(CoreLay.DatabaseName)) Then
                        bIsOK = True
                    ElseIf HereFilters.ActiveCountSelection(CoreLay.DatabaseName).data.ContainsKey(i) = False Then
                        bIsOK = True
                    ElseIf IsNothing(HereFilters.Selections(CoreLay.DatabaseName)) OrElse HereFilters.Selections(CoreLay.DatabaseName).Count = 0 Then
                        bIsOK = True
                    Else
                        bIsOK = False
                    End If
                    If bIsOK = True Then
                        AxesItemNr1 = DD.Entities(i).CoreEntity.ItemNumber
                    Else
                        AxesItemNr1 = HereFilters.ActiveCountSelection(CoreLay.DatabaseName).data(i)
                    End If

                    AxesItemNr2 = 0
                    bIsOK = False
                    ' The page count follows the same rule with ActiveCountPages and Pages.
                    If IsNothing(HereFilters.ActiveCountPages) Then
                        bIsOK = True
                    ElseIf Not HereFilters.ActiveCountPages.ContainsKey(CoreLay.DatabaseName) OrElse IsNothing(HereFilters.ActiveCountPages(CoreLay.DatabaseName)) Then
                        bIsOK = True
                    ElseIf HereFilters.ActiveCountPages(CoreLay.DatabaseName).data.ContainsKey(i) = False Then
                        bIsOK = True
                    ElseIf IsNothing(HereFilters.Pages(CoreLay.DatabaseName)) OrElse HereFilters.Pages(CoreLay.DatabaseName).Count = 0 Then
                        bIsOK = True
                    Else
                        bIsOK = False
                    End If
                    If bIsOK = True Then
                        AxesItemNr2 = DD.Entities(i).CoreEntity.ItemNumber
                    Else
                        AxesItemNr2 = HereFilters.ActiveCountPages(CoreLay.DatabaseName).data(i)
                    End If
                    ' selected situation has no element for this Axis get use all
                    avgSiz1PivAsx = Math.Min(AxesItemNr1, AxesItemNr2)
                    ' A zero minimum falls back to the full count. Example: item counts 10 and 50,
                    ' a selection count of 3 on the first axis and no page counts give a Size of
                    ' 500 and a SizeSelected of 3 × 50 = 150.
                    If avgSiz1PivAsx = 0 Then
                        avgSiz1PivAsx = DD.Entities(i).CoreEntity.ItemNumber
                    End If
                    ThisBlockSem.SizeSelected *= avgSiz1PivAsx

                Next
                ' Drops the trailing comma and space. Example: two dimensions give "2D: Desc1,
                ' Desc2 [ver.4]".
                ThisBlockSem.CubeDescription = Left(ThisBlockSem.CubeDescription, Len(ThisBlockSem.CubeDescription) - 2) & " [ver." & ThisBlockSem.CubeVersion.VersionNumber.ToString & "]"
                ' Taken before SizeSelected becomes a percentage, so the block histogram rests on
                ' the raw selected product.
                Dim SemHistoValue = GetSemHistogramValue(ThisBlockSem.SizeSelected)
                ' Order of precedence: the flagged first-position block, then an empty selection
                ' (101 from GetSemHistogramValue), then PossibleData for a version needing roll-up
                ' (Logic), and otherwise Good.
                If oneBlockAnaBlockId <> Guid.Empty AndAlso ThisBlockId = oneBlockAnaBlockId Then
                    ThisBlockSem.LayoutBlockTrafficLight = LayoutAnalysisTrafficLight.FaultInput
                ElseIf SemHistoValue = 101 Then
                    ' pseudo NULL empty block
                    ThisBlockSem.Histogram = 0
                    ThisBlockSem.LayoutBlockTrafficLight = LayoutAnalysisTrafficLight.FaultInput
                    ThisBlockSem.Message = "Current Selection Is Empty"
                Else
                    ThisBlockSem.Histogram = SemHistoValue
                    If ThisBlockSem.Logic Then
                        ThisBlockSem.LayoutBlockTrafficLight = LayoutAnalysisTrafficLight.PossibleData
                    Else
                        ThisBlockSem.LayoutBlockTrafficLight = LayoutAnalysisTrafficLight.Good
                    End If
                End If
                ' The summary keeps the lower value, so the enum order decides which light
                ' prevails.
                If ThisBlockSem.LayoutBlockTrafficLight < LayoutSem.LayoutBlockTrafficLight Then
                    LayoutSem.LayoutBlockTrafficLight = ThisBlockSem.LayoutBlockTrafficLight
                End If

                ' protezione contro cubi nuovi 0.00 MB
                If AxesSizeRecord = 0 Then
                    ThisBlockSem.Ratio = 1
                Else
                    ' Compares the version's full size with the block's axis product. Example: a
                    ' Size of 500 over an axis product of 50 gives 10.
                    ThisBlockSem.Ratio = ThisBlockSem.Size / AxesSizeRecord
                End If

                Dim CubeSource As String
                ' ProtocolIdx 0 is labelled MDB and anything else RDB; the label only feeds the
                ' message.
                If ThisBlockSem.CubeVersion.ProtocolIdx = 0 Then
                    CubeSource = "MDB"
                Else
                    CubeSource = "RDB"
                End If
                ' The first cube with the block's cube name supplies the data type and the numeric
                ' part of its name.
                For Each c In DD.CubesWithVariations
                    If c.Name = ThisBlockSem.CubeName Then
                        ThisCubeVariants = c
                        Exit For
                    End If
                Next
                If Not IsNothing(ThisCubeVariants) Then
                    ' Val reads the number after the first character, stopping at the first
                    ' character that is not part of a number; it gives 0 when there is none.
                    MaxCubeIdxSelected = Val(Mid(ThisCubeVariants.Name, 2))
                    ThisBlockSem.DataType = ThisCubeVariants.DataType
                End If
                ' Example: cube number 12 and version 3 format as FileName: V0120003.
                ThisBlockSem.Message = "DataType: " & ThisBlockSem.DataType.ToString & vbCrLf &
                    "FileName: V" & Format(MaxCubeIdxSelected, "000") & Format(ThisBlockSem.CubeVersion.VersionNumber, "0000") & "    [" & CubeSource & "]"

                ' Summary totals. LayoutSem.Ratio holds the sum of the axis products until it is
                ' turned into a ratio after the loop.
                LayoutSem.Size += ThisBlockSem.Size
                LayoutSem.SizeSelected += ThisBlockSem.SizeSelected
                LayoutSem.Ratio += AxesSizeRecord
                If ThisBlockSem.Size = 0 Then
                    ThisBlockSem.SizeSelected = 0
                Else

                    ' From here SizeSelected is a percentage of Size. Example: 150 of 500 gives
                    ' 30.
                    ThisBlockSem.SizeSelected = ThisBlockSem.SizeSelected / ThisBlockSem.Size * 100
                End If
            Catch ex As Exception
                ' Any failure while sizing, such as an index missing from DD.Entities, marks only
                ' this block; the layout totals keep whatever was added before the failure.
                ThisBlockSem.LayoutBlockTrafficLight = LayoutAnalysisTrafficLight.FaultInput
                ThisBlockSem.Message = "Unable to analyze this block"
            End Try
        Next
        If bHaveBlockAnalysis = True Then
            If LayoutSem.Ratio = 0 Then
                LayoutSem.Ratio = 1
            Else
                ' The layout ratio is the total full size over the total axis product. Example:
                ' blocks with Sizes 500 and 200 and axis products 50 and 100 give 700 / 150 ≈
                ' 4.67.
                LayoutSem.Ratio = LayoutSem.Size / LayoutSem.Ratio
            End If
            If LayoutSem.Size = 0 Then
                LayoutSem.SizeSelected = 0
            Else

                LayoutSem.SizeSelected = LayoutSem.SizeSelected / LayoutSem.Size * 100
            End If
            LayoutSem.Message = "Summarizing Ratio = " & LayoutSem.Ratio.ToString
            ' Here the histogram is taken from the layout percentage, not from a raw product.
            LayoutSem.Histogram = GetSemHistogramValue(LayoutSem.SizeSelected)
        Else
            LayoutSem.LayoutBlockTrafficLight = LayoutAnalysisTrafficLight.FaultInput
        End If

        If BiAxesActivePaginated.Count > 0 Then
            ' Entries left in the check list are layout axes that no scored version covered; they
            ' make the whole layout FaultInput whatever the blocks scored.
            LayoutSem.LayoutBlockTrafficLight = LayoutAnalysisTrafficLight.FaultInput
        End If

        Return LayoutBlockSem
    End Function

    ''' <summary>
    ''' Chooses the version of the block's cube that best fits the layout and returns it in a new
    ''' LayoutBlockParams. The axis list is the layout entities plus the block's DetailBy,
    ''' ReferA/B/C, TotalBy and tuner entities, trimmed by KeepPrimaryEnts, and its item-count
    ''' product is returned through wSizeLayBlk. Effects on the caller: EntsLay gains DetailByIdx
    ''' and EntsChk loses the covered entities. LayoutSem.Logic becomes True when a chosen version
    ''' needs roll-up. Returns Nothing on any exception.
    ''' </summary>
    Private Shared Function GetSemBlock(DD As DataDictionary, CoreLay As CoreLayout, HereFilters As ClientFilters,
           ATOtuners As List(Of Integer), ThisBlock As Block, ByRef LayoutSem As LayoutBlockParams, ByRef EntsLay As List(Of Integer),
           ByRef EntsSel As List(Of Integer), ByRef EntsChk As List(Of Integer), EntsOne As List(Of Integer), EntsPagToLay As List(Of Integer), EntsPagToSel As List(Of Integer),
           ByRef wSizeLayBlk As Long, Optional ByVal IsDataFlowTarget As Boolean = False) As LayoutBlockParams

        ' Starts at 0 on each call; only versions scored in this call compete.
        Dim bestScore As Integer
        Dim ThisSem As New LayoutBlockParams
        Try
            Dim axLay2sua As List(Of Integer)
            Dim BlkKey As Guid = ThisBlock.ID
            Dim SelectedEntIdx As Integer
            Dim maxEntCount As Integer
            ' Only Infocube blocks have a cube to score; any other block type returns Nothing, and
            ' GetSem leaves that block's entry as Nothing.
            If CoreLay.Blocks(BlkKey).BlockType <> BlockType.Infocube Then
                Return Nothing
            End If

            Dim SemResult As Integer = 0

            Dim CubeBlock As InfocubeBlock = CType(CoreLay.Blocks(BlkKey), InfocubeBlock)
            If Not IsNothing(CubeBlock) AndAlso CubeBlock.DetailByIdx > 0 AndAlso Not EntsLay.Contains(CubeBlock.DetailByIdx) Then
                EntsLay.Add(CubeBlock.DetailByIdx)
            End If
            ' axLay2sua is a copy, so the block's own entities added below stay out of the
            ' caller's layout list.
            axLay2sua = New List(Of Integer)(EntsLay)
            If Not IsNothing(CoreLay.Blocks(BlkKey).DetailBy) AndAlso CoreLay.Blocks(BlkKey).DetailBy.Idx > 0 Then
                SelectedEntIdx = CoreLay.Blocks(BlkKey).DetailBy.Idx
                If Not axLay2sua.Contains(SelectedEntIdx) Then axLay2sua.Add(SelectedEntIdx)
            End If
            ' Analysis | Analysis per blocco
            ' manca integrazione con Block.Related....
            If CoreLay.Blocks(BlkKey).ReferAIdx > 0 Then
                SelectedEntIdx = CoreLay.Blocks(BlkKey).ReferAIdx
                If Not axLay2sua.Contains(SelectedEntIdx) Then axLay2sua.Add(SelectedEntIdx)
            End If
            If CoreLay.Blocks(BlkKey).ReferBIdx > 0 Then
                SelectedEntIdx = CoreLay.Blocks(BlkKey).ReferBIdx
                If Not axLay2sua.Contains(SelectedEntIdx) Then axLay2sua.Add(SelectedEntIdx)
            End If
            If CoreLay.Blocks(BlkKey).ReferCIdx > 0 Then
                SelectedEntIdx = CoreLay.Blocks(BlkKey).ReferCIdx
                If Not axLay2sua.Contains(SelectedEntIdx) Then axLay2sua.Add(SelectedEntIdx)
            End If

            If CoreLay.Blocks(BlkKey).TotalBy.Count > 0 Then
                For j = 0 To CoreLay.Blocks(BlkKey).TotalBy.Count - 1
                    ' TotalBy indices of 0 or less are skipped.
                    If CoreLay.Blocks(BlkKey).TotalByIdxs(j) > 0 Then
                        SelectedEntIdx = CoreLay.Blocks(BlkKey).TotalByIdxs(j)
                        If Not axLay2sua.Contains(SelectedEntIdx) Then axLay2sua.Add(SelectedEntIdx)
                    End If
                Next
            End If


            If Not IsNothing(ATOtuners) AndAlso ATOtuners.Count > 0 Then
                For Each iAtoTun In ATOtuners
                    If Not axLay2sua.Contains(iAtoTun) Then axLay2sua.Add(iAtoTun)
                Next
            End If


            ' -----------------------------------
            ' aggiorna eventuali entityAtTree relazionali 
            KeepPrimaryEnts(DD, axLay2sua)
            ' The product of the item counts of the trimmed axes. Example: axes with 10 and 5
            ' items give 50; with no axes the value stays 1.
            wSizeLayBlk = 1
            For j = 0 To axLay2sua.Count - 1
                wSizeLayBlk *= DD.Entities(axLay2sua(j)).CoreEntity.ItemNumber
            Next
            Dim bestSizeLog As Double = 0.0
            For Ix = 0 To DD.CubesWithVariations.Count - 1
                If IsNothing(DD.CubesWithVariations(Ix)) Then
                    Continue For
                End If
                ' Only the first cube with the block's name is scored; the search stops after it.
                If DD.CubesWithVariations(Ix).Name = CubeBlock.CubeName Then
                    For Each ThisVer In DD.CubesWithVariations(Ix).Version
                        ThisSem.CubeName = CubeBlock.CubeName
                        ThisSem.Size = 1
                        ThisSem.SizeSelected = 1
                        Dim SemCheck As Integer = 0
                        SemResult = 0
                        ' Bounds the dimension loops in SetScoreVer. isLogic below starts as "the
                        ' version has more dimensions than the block's axes", and SetScoreVer can
                        ' change it through ByRef.
                        maxEntCount = ThisVer.Dimensions.Count
                        Dim isLogic As Boolean

                        ' PlawDimension alla pagina chiede di sapere le categorie incluse in altre categorie e non comprese direttamente nel piano
                        ' O li fai includere lì dentro, oppure togline visibilità e passi dalla pagina (es. soft)
                        isLogic = ThisVer.Dimensions.Count > axLay2sua.Count

                        ' The axis pass adds 64 per covered axis and the selection pass 1 per
                        ' covered selection, so axis coverage outweighs selection coverage.
                        SemResult = SetScoreVer(DD, ThisVer, axLay2sua, EntsPagToLay, maxEntCount, False, SemCheck, isLogic, EntsChk, EntsOne)
                        ' EntsPagToSel is passed ByVal, so this clears only the local reference.
                        ' The selection pass gets no page list, and the caller's list is left as
                        ' it was.
                        EntsPagToSel = Nothing
                        SemResult += SetScoreVer(DD, ThisVer, EntsSel, EntsPagToSel, maxEntCount, True, SemCheck, isLogic, EntsChk, EntsOne)
                        ' bestScore holds the best score so far. A version that beats it replaces
                        ' the chosen version; one that ties it must also pass the SizeLog test below.
                        If bestScore = 0 Or SemResult >= bestScore Then
                            ' A strictly better score resets bestSizeLog so that the SizeLog test
                            ' cannot block it. A chosen SizeLog of 0 leaves bestSizeLog at 0, so
                            ' the next version with an equal score takes over.
                            If SemResult > bestScore Then bestSizeLog = 0
                            bestScore = SemResult
                            ' 20200920
                            If CoreLay.Blocks(BlkKey).AllowChanges Or IsDataFlowTarget Then
                                If bestSizeLog = 0 Or ThisVer.SizeLog > bestSizeLog Then
                                    bestSizeLog = ThisVer.SizeLog
                                    ThisSem.CubeVersion = ThisVer
                                    ' isLogic reflects the page merging and the roll-up matches
                                    ' that SetScoreVer applied through ByRef.
                                    ThisSem.Logic = isLogic
                                    If isLogic = True Then LayoutSem.Logic = True
                                End If
                            Else
                                If bestSizeLog = 0 Or ThisVer.SizeLog < bestSizeLog Then
                                    bestSizeLog = ThisVer.SizeLog
                                    ThisSem.CubeVersion = ThisVer
                                    ThisSem.Logic = isLogic
                                    If isLogic = True Then LayoutSem.Logic = True
                                End If
                            End If

                        End If
                    Next
                    ' questo rimarrà un caso speciale perché si basa su MDB caricato....
                    ' Analysis | Analysis per blocco
                    If IsDataFlowTarget And Not IsNothing(ThisSem.CubeVersion) Then
                        ' The data-flow target hands its chosen dimensions to the caller's
                        ' EntsLay; this is how GetSem gets the layout entities for a target.
                        For d = 0 To ThisSem.CubeVersion.Dimensions.Count - 1
                            EntsLay.Add(ThisSem.CubeVersion.Dimensions(d).EntityIdx)
                        Next
                    End If
                    Exit For
                End If
            Next
            Return ThisSem
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps a cell count to a byte score that falls as the count grows: 100 - (n^0.14 - 1) × 6,
    ''' with a floor of 3. Example: n = 1 gives 100, and n = 1,000,000 gives 100 - 5.92 × 6 ≈ 64.5,
    ''' which becomes 64 on return. The floor of 3 applies above about 660 million, and any
    ''' exception yields 0.
    ''' </summary>
    Private Shared Function GetSemHistogramValue(ByVal ThisNumber As Long) As Byte
        Try
            ' 0 means an empty selection; 101 lies outside the 3 to 100 range, so GetSem can tell
            ' it apart.
            If ThisNumber = 0 Then
                Return 101
            End If
            Dim Output As Double = 100 - (((ThisNumber ^ 0.14) - 1) * 6)
            Output = Math.Max(Output, 3)
            Return Output
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Scores one version against an entity list: 64 for each list entity it covers, or 1 when
    ''' IsSel is true. Matched axes are removed from EntsChk, and wIsLogic is updated through ByRef.
    ''' </summary>
    Private Shared Function SetScoreVer(DD As DataDictionary, Ver As CubeVersion, EntsLst As List(Of Integer), EntsPag As List(Of Integer), CubeNrd As Short, IsSel As Boolean,
                                        ByRef conta As Integer, ByRef wIsLogic As Boolean, ByRef EntsChk As List(Of Integer), EntsOne As List(Of Integer)) As Integer

        ' Collects the distinct dimension indices (or their original or replicated indices)
        ' accounted for, by an exact match or by being single-valued; when the count reaches
        ' CubeNrd, every dimension is accounted for.
        Dim EntsFnd As New List(Of Integer)
        Dim IdxFnd As Integer
        Dim CubeAsxIdx As New List(Of Integer)

        Dim EntsLstWrk As List(Of Integer)
        ' Without page entities the caller's list is scored directly. Otherwise a copy gains each
        ' page entity that is a dimension of this version or appears in a dimension's
        ' MoreAggregate or LessAggregate list, so a version holding the paged level or a neighbour
        ' in its tree gets credit for it.
        If IsNothing(EntsPag) OrElse EntsPag.Count = 0 Then
            EntsLstWrk = EntsLst
        Else
            EntsLstWrk = New List(Of Integer)(EntsLst)
            ' aggiungi TestPagEntInVis()
            For Each EntPagIdx As Integer In EntsPag
                For j = 0 To CubeNrd - 1
                    ' this fearure permits client CubesVariant : use more cubes accordingly default pagination
                    IdxFnd = Ver.Dimensions(j).EntityIdx
                    If IdxFnd = EntPagIdx Then
                        If Not EntsLstWrk.Contains(EntPagIdx) Then EntsLstWrk.Add(EntPagIdx)
                    Else
                        Dim isLower As Boolean = False
                        For jj = 0 To DD.GetEntity(IdxFnd).MoreAggregate.Count - 1
                            If EntPagIdx = DD.GetEntity(IdxFnd).MoreAggregate(jj).Idx Then
                                isLower = True
                                ' this is to handle the case one Page axis is paginated wioth more elements
                                ' sure you want #dimensions version should be checked but at least you suggest Vers to select
                                If EntsLstWrk.Contains(EntPagIdx) Then
                                    Exit For
                                End If
                                EntsLstWrk.Add(EntPagIdx)
                                Exit For
                            End If
                        Next
                        If isLower = False Then
                            For jj = 0 To DD.GetEntity(IdxFnd).LessAggregate.Count - 1
                                If EntPagIdx = DD.GetEntity(IdxFnd).LessAggregate(jj).Idx Then
                                    isLower = True
                                    ' can ever be that 2 levels have same pag value??
                                    If EntsLstWrk.Contains(EntPagIdx) Then
                                        Exit For
                                    End If
                                    EntsLstWrk.Add(EntPagIdx)
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Next
            Next

            ' Only when pages were added: the copy is trimmed and, in the axis pass, wIsLogic is
            ' recomputed as "more dimensions than working entities".
            If EntsLstWrk.Count > EntsLst.Count Then
                KeepPrimaryEnts(DD, EntsLstWrk)
                If IsSel = False Then
                    wIsLogic = (Ver.Dimensions.Count > EntsLstWrk.Count)
                End If
            End If
        End If

        ' nomi mutuati da layout.aspx.vb di v1
        Dim lstResult As Integer = 0
        Dim IsInCube As Boolean
        ' Each working entity is tried against each dimension, together with that dimension's
        ' original and replicated indices; IsInCube carries over across dimensions for the same
        ' entity.
        For c = 0 To EntsLstWrk.Count - 1
            ' this detects axes external to cube active
            IsInCube = False
            For j = 0 To CubeNrd - 1
                ' this fearure permits client CubesVariant : use more cubes accordingly default pagination
                IdxFnd = Ver.Dimensions(j).EntityIdx
                ' Analysis | Analysis per blocco
                CubeAsxIdx.Clear()
                CubeAsxIdx.Add(IdxFnd)
                ' question: replica is not in same tree?
                CubeAsxIdx.Add(DD.GetEntity(IdxFnd).IdxOriginal)
                CubeAsxIdx.Add(DD.GetEntity(IdxFnd).IdxReplicated)

                ' CubeAsxIdx holds this dimension and its original and replicated indices.
                ' The pass reuses IdxFnd as the loop variable.
                For Each IdxFnd In CubeAsxIdx
                    Dim WasInCube As Boolean = IsInCube
                    ' Non-positive indices (no original or replica) and entities with no items are
                    ' passed over.
                    If IdxFnd <= 0 OrElse
                        DD.Entities(IdxFnd).CoreEntity.ItemNumber <= 0 Then

                    ElseIf DD.GetEntity(IdxFnd).Tree = DD.GetEntity(EntsLstWrk(c)).Tree Then

                        If IdxFnd = EntsLstWrk(c) Then
                            IsInCube = True
                            If Not EntsFnd.Contains(IdxFnd) Then
                                EntsFnd.Add(IdxFnd)
                            End If
                            ' asx centra, non puo mancare nel piano, si rimuove dal check a piede di funzione
                            If EntsChk.Contains(EntsLstWrk(c)) Then
                                EntsChk.Remove(EntsLstWrk(c))
                            End If
                        ElseIf EntsOne.Contains(IdxFnd) Then
                            ' is asx separate in view with One evid
                            ' this Is performance enhance because every dim one value should become internally one row
                            IsInCube = True
                            If Not EntsFnd.Contains(IdxFnd) Then
                                EntsFnd.Add(IdxFnd)
                            End If
                        End If
                        ' A roll-up match: the list entity is a coarser level listed in this
                        ' dimension's MoreAggregate. The version covers it only by rolling up, so
                        ' this marks the version Logic and adds nothing to EntsFnd.
                        If IsInCube = False AndAlso DD.GetEntity(IdxFnd).Tree <> 0 Then
                            ' this detects aggregating axes
                            For jj = 0 To DD.GetEntity(IdxFnd).MoreAggregate.Count - 1
                                If EntsLstWrk(c) = DD.GetEntity(IdxFnd).MoreAggregate(jj).Idx Then
                                    IsInCube = True
                                    If EntsChk.Contains(EntsLstWrk(c)) Then
                                        EntsChk.Remove(EntsLstWrk(c))
                                    End If
                                    wIsLogic = True
                                    Exit For
                                End If
                            Next
                        End If

                        ' Each list entity scores once, at its first hit.
                        If IsInCube = True AndAlso Not WasInCube Then
                            ' conta is shared by both passes in GetSemBlock and counts hits across
                            ' them.
                            conta += 1
                            If IsSel Then
                                lstResult += 1
                            Else
                                ' The axis pass weighs 64 per entity. Example: axis A matched
                                ' exactly and axis B reached through a dimension's MoreAggregate
                                ' score 128, and one matched selection adds 1, giving 129.
                                lstResult += 64
                            End If
                        End If
                    ElseIf EntsOne.Contains(IdxFnd) AndAlso
                        Not EntsFnd.Contains(IdxFnd) Then
                        ' A single-valued dimension from another tree is still counted as
                        ' accounted for, without scoring.
                        EntsFnd.Add(IdxFnd)
                    End If
                    ' Stops scanning this dimension's candidates once the entity is matched and
                    ' every dimension is accounted for.
                    If IsInCube And EntsFnd.Count = CubeNrd Then
                        Exit For
                    End If
                Next
            Next
        Next
        ' Every dimension accounted for, exactly or as single-valued, clears wIsLogic and
        ' overrides any earlier roll-up setting.
        If EntsFnd.Count = CubeNrd Then
            wIsLogic = False
        End If

        Return lstResult

    End Function

    ''' <summary>
    ''' Removes, one at a time, any tree entity whose LessAggregate list contains another tree
    ''' entity of the list, and rescans from the start after each removal until none qualifies; the
    ''' list changes in place. Example: with A and B in the list and B listed in A.LessAggregate, A
    ''' is removed and B stays. Entities with Tree 0 are never removed and never count as evidence.
    ''' </summary>
    Public Shared Sub KeepPrimaryEnts(DD As DataDictionary, ByRef EntsLst As List(Of Integer))
        Dim rEnt As Integer
        Dim SearchIdx As Integer = 0
        ' SearchIdx holds the position to remove in this round, or -1 once the list no longer
        ' changes; its starting value of 0 only serves to enter the loop.
        Do While SearchIdx > -1
            SearchIdx = -1
            For i = 0 To EntsLst.Count - 1
                If DD.GetEntity(EntsLst(i)).Tree > 0 Then
                    rEnt = EntsLst(i)
                    SearchIdx = -1
                    For j = 0 To EntsLst.Count - 1
                        If j <> i AndAlso DD.GetEntity(EntsLst(j)).Tree > 0 Then
                            For cc = 0 To DD.GetEntity(rEnt).LessAggregate.Count - 1
                                If EntsLst(j) = DD.GetEntity(rEnt).LessAggregate(cc).Idx Then
                                    SearchIdx = i
                                    Exit For
                                End If
                            Next
                            If SearchIdx > -1 Then Exit For
                        End If
                    Next

                    If SearchIdx > -1 Then
                        Exit For
                    End If
                End If
            Next
            If SearchIdx > -1 Then
                ' Removing by value takes out the first entry equal to the value found at
                ' SearchIdx.
                EntsLst.Remove(EntsLst(SearchIdx))
            End If
        Loop
    End Sub

End Class
