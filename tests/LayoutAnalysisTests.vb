''' <summary>
''' Checks LayoutAnalysis against a data dictionary of five entities and three cubes that the
''' constructor builds anew for each test, so changes a test makes, such as disabling Customer or
''' inserting versions, don't carry into the next one. Helpers build layouts on database "DB", add
''' InfocubeBlocks under their own IDs, and prepare a filter set with two Products selected. Each
''' test calls one analysis method and compares cube names, sorted axis sets, traffic lights, sizes,
''' ratios, histograms and messages with hand-worked numbers.
''' </summary>
Public Class LayoutAnalysisTests

    ''' <summary>
    ''' Entity indexes, used as keys in DD.Entities, as cube dimensions and as layout entries.
    ''' </summary>
    Private Const Year = 1, Month = 2, Product = 3, Customer = 4, Month2 = 5

    ' Year over Month in tree 1; Product and Customer (no user view) in no tree; Month2 in
    ' tree 2 with Month as its original. C001 has two versions on Month and Product, C002 is
    ' on Customer and C003 on Month2.
    Private ReadOnly DD As New DataDictionary
    ''' <summary>
    ''' Has no "DB" entry in any table, and the tests expect SizeSelected 100 with it.
    ''' </summary>
    Private ReadOnly NoFilters As New ClientFilters

    Public Sub New()
        AddEntity(Year, "Year", 1, 3)
        AddEntity(Month, "Month", 1, 36)
        AddEntity(Product, "Product", 0, 500)
        AddEntity(Customer, "Customer", 0, 200).AllowUserView = False
        ' Setting IdxOriginal makes DD.HasReplication True; GetLayoutCubes is expected to match
        ' Month2 through Month.
        AddEntity(Month2, "Month2", 2, 36).IdxOriginal = Month
        DD.GetEntity(Year).LessAggregate.Add(DD.GetEntity(Month))
        DD.GetEntity(Month).MoreAggregate.Add(DD.GetEntity(Year))
        ' Both C001 versions have the same dimensions and differ only in SizeLog, 2.5 against 1.2,
        ' which the version choice tests rely on.
        AddCube("C001", NewVersion(1, 2.5, Month, Product), NewVersion(2, 1.2, Month, Product))
        AddCube("C002", NewVersion(1, 0.8, Customer))
        AddCube("C003", NewVersion(1, 0.5, Month2))
    End Sub

    Private Function AddEntity(Idx As Integer, Description As String, Tree As Integer, ItemNumber As Long) As Entity
        Dim Ent As New Entity With {.Idx = Idx, .Description = Description, .Tree = Tree, .Enabled = True, .AllowUserView = True}
        Ent.CoreEntity.ItemNumber = ItemNumber
        DD.Entities.Add(Idx, Ent)
        Return Ent
    End Function

    Private Function NewVersion(VersionNumber As Integer, SizeLog As Double, ParamArray EntityIdxs() As Integer) As CubeVersion
        Dim Ver As New CubeVersion With {.VersionNumber = VersionNumber, .SizeLog = SizeLog}
        Ver.Dimensions.AddRange(EntityIdxs.Select(Function(Idx) New CubeDimension With {.EntityIdx = Idx}))
        Return Ver
    End Function

    Private Sub AddCube(Name As String, ParamArray Versions() As CubeVersion)
        ' Every cube gets DataType Currency, which shows up in the block message checked later.
        Dim NewCube As New Cube With {.Name = Name, .DataType = "Currency"}
        NewCube.Version.AddRange(Versions)
        DD.CubesWithVariations.Add(NewCube)
    End Sub

    Private Shared Function NewLayout(ParamArray EntityIdxs() As Integer) As CoreLayout
        Dim Lay As New CoreLayout With {.DatabaseName = "DB"}
        Lay.Entities.AddRange(EntityIdxs.Select(Function(Idx) New LayoutEntity With {.EntityIdx = Idx}))
        Return Lay
    End Function

    Private Shared Function AddBlock(Lay As CoreLayout, CubeName As String, Optional Position As Integer = 0) As InfocubeBlock
        Dim Blk As New InfocubeBlock With {.CubeName = CubeName, .Position = Position}
        ' Keyed by the block's own ID so rows of GetLayoutAnalysisAll can be found with Blk.ID.
        Lay.Blocks.Add(Blk.ID, Blk)
        Return Blk
    End Function

    ' Year and Product on C001 at Position 0 and C002 at Position 1, two Products selected.
    Private Function SelectedLayout(ByRef HereFilters As ClientFilters) As CoreLayout
        ' ByRef lets the helper hand back the new filter set alongside the layout; callers pass a
        ' variable holding Nothing.
        Dim Lay = NewLayout(Year, Product)
        AddBlock(Lay, "C001", 0)
        AddBlock(Lay, "C002", 1)
        HereFilters = New ClientFilters
        Dim Sel As New UserSelection With {.EntityIdx = Product}
        Sel.ElementsList.AddRange({"P1", "P2"})
        HereFilters.Selections("DB") = New List(Of UserSelection) From {Sel}
        Dim Count As New ActiveCount
        ' The expected selected size of C001 uses this count: Month 36 * Product 2 = 72.
        Count.data(Product) = 2
        HereFilters.ActiveCountSelection("DB") = Count
        Return Lay
    End Function

    Private Shared Function Names(Cubes As List(Of Cube)) As String()
        Return Cubes.Select(Function(c) c.Name).ToArray()
    End Function

    Private Shared Function Sorted(Idxs As IEnumerable(Of Integer)) As Integer()
        ' Sorting lets axis sets be compared regardless of the order they come back in.
        Return Idxs.OrderBy(Function(Idx) Idx).ToArray()
    End Function

    ' GetLayoutCubes

    <Fact>
    Public Sub GetLayoutCubes_KeepsCubesMeetingEveryLayoutEntityUntilBlocksExist()
        Dim Lay = NewLayout(Year, Product)
        ' Year is met as Month's more aggregate level; C002 and C003 miss Product.
        Assert.Equal({"C001"}, Names(LayoutAnalysis.GetLayoutCubes(DD, Lay)))
        ' With any block present, all three cubes are expected, not just those meeting the layout
        ' entities.
        AddBlock(Lay, "C002")
        Assert.Equal({"C001", "C002", "C003"}, Names(LayoutAnalysis.GetLayoutCubes(DD, Lay)))
    End Sub

    <Fact>
    Public Sub GetLayoutCubes_CountsAReplicatedDimensionWhoseOriginalHasTheLayoutEntityAbove()
        ' With only Year in the layout, C001 meets it through Month and C003 through Month2, whose
        ' original is Month with Year above; C002 on Customer misses it.
        Assert.Equal({"C001", "C003"}, Names(LayoutAnalysis.GetLayoutCubes(DD, NewLayout(Year))))
    End Sub

    ' GetLayoutAxes

    <Fact>
    Public Sub GetLayoutAxes_GivesTheBlockCubeDimensionsAndTheirMoreAggregateLevels()
        Dim Lay = NewLayout(Year, Product)
        AddBlock(Lay, "C001")
        ' C001 gives Month and Product, and Year joins as Month's more aggregate level.
        Assert.Equal({Year, Month, Product}, Sorted(LayoutAnalysis.GetLayoutAxes(DD, Lay, False)))
    End Sub

    <Fact>
    Public Sub GetLayoutAxes_KeepsEnabledEntitiesOriginalsAndHiddenOnesOnlyForDataFlow()
        Dim Lay = NewLayout(Year)
        DD.GetEntity(Customer).Enabled = False
        ' No blocks, so axes come from the cubes' dimensions: the disabled Customer is left out
        ' while Year enters above Month.
        Assert.Equal({Year, Month, Product, Month2}, Sorted(LayoutAnalysis.GetLayoutAxes(DD, Lay, False)))
        DD.GetEntity(Customer).Enabled = True
        AddBlock(Lay, "C002")
        AddBlock(Lay, "C003")
        ' Month enters as the original of Month2 and Customer is dropped for having no user view;
        ' with IsDataFlow True it is kept.
        Assert.Equal({Month, Month2}, Sorted(LayoutAnalysis.GetLayoutAxes(DD, Lay, False)))
        Assert.Equal({Month, Customer, Month2}, Sorted(LayoutAnalysis.GetLayoutAxes(DD, Lay, True)))
    End Sub

    ' GetLayoutAnalysis, GetLayoutAnalysisAll and GetLayoutAnalysisBlock

    <Fact>
    Public Sub GetLayoutAnalysis_SummarizesTheBlocks()
        Dim HereFilters As ClientFilters = Nothing
        Dim Lay = SelectedLayout(HereFilters)
        Dim Row = LayoutAnalysis.GetLayoutAnalysis(DD, Lay, HereFilters, Nothing, Nothing)
        ' C001 is PossibleData, C002 Good; sizes 18000 + 200 with 72 + 200 selected, each over
        ' the layout's axis product 3 * 500.
        Assert.Equal(LayoutAnalysisTrafficLight.PossibleData, Row.LayoutBlockTrafficLight)
        Assert.Equal(18200, Row.Size)
        ' 272 / 18200 * 100 is about 1.4945 percent.
        Assert.Equal(272 / 18200 * 100, Row.SizeSelected, 9)
        ' 3000 is the axis product 1500 counted once for each of the two blocks, so the ratio is
        ' about 6.067.
        Assert.Equal(18200 / 3000, Row.Ratio, 9)
        Assert.Equal(100, Row.Histogram)
        Assert.Equal("Summarizing Ratio = " & (18200 / 3000).ToString, Row.Message)
    End Sub

    <Fact>
    Public Sub GetLayoutAnalysisAll_GivesEveryBlockAndTheLayoutRow()
        Dim HereFilters As ClientFilters = Nothing
        Dim Lay = SelectedLayout(HereFilters)
        ' Month on C002 makes its axis product 36 * 500; C001 keeps its own 3 * 500.
        Lay.Blocks.Values(1).ReferAIdx = Month
        Dim Rows = LayoutAnalysis.GetLayoutAnalysisAll(DD, Lay, HereFilters, Nothing, Nothing)
        Assert.Equal(3, Rows.Count)
        Assert.Equal(LayoutAnalysisTrafficLight.PossibleData, Rows(Guid.Empty).LayoutBlockTrafficLight)
        Dim C001Row = Rows(Lay.Blocks.Values(0).ID), C002Row = Rows(Lay.Blocks.Values(1).ID)
        ' Year is met only through Month, so C001 is PossibleData.
        Assert.Equal(LayoutAnalysisTrafficLight.PossibleData, C001Row.LayoutBlockTrafficLight)
        Assert.Equal("2D: Month, Product [ver.2]", C001Row.CubeDescription)
        ' 72 / 18000 * 100 = 0.4 percent.
        Assert.Equal(72 / 18000 * 100, C001Row.SizeSelected, 9)
        Assert.Equal(95, C001Row.Histogram)
        ' 18000 / 1500 = 12, since C001's axes stay Year and Product.
        Assert.Equal(18000 / 1500, C001Row.Ratio, 9)
        Assert.Equal(LayoutAnalysisTrafficLight.Good, C002Row.LayoutBlockTrafficLight)
        Assert.Equal("1D: Customer [ver.1]", C002Row.CubeDescription)
        ' C002's 200 items over its axis product 36 * 500 = 18000, about 0.0111.
        Assert.Equal(200 / 18000, C002Row.Ratio, 9)
    End Sub

    <Fact>
    Public Sub GetLayoutAnalysisBlock_ChoosesTheBestCoveringThenTheSmallestVersion()
        Dim Lay = NewLayout(Month, Product)
        Dim Blk = AddBlock(Lay, "C001")
        Dim Row = LayoutAnalysis.GetLayoutAnalysisBlock(DD, Lay, NoFilters, Nothing, Blk)
        ' Versions 1 and 2 both cover Month and Product; version 2 wins with SizeLog 1.2 against
        ' 2.5.
        Assert.Equal(2, Row.CubeVersion.VersionNumber)
        Assert.Equal("2D: Month, Product [ver.2]", Row.CubeDescription)
        Assert.Equal(LayoutAnalysisTrafficLight.Good, Row.LayoutBlockTrafficLight)
        Assert.Equal(18000, Row.Size)
        ' No filters, so the whole size counts as selected.
        Assert.Equal(100, Row.SizeSelected)
        Assert.Equal(82, Row.Histogram)
        Assert.Equal("DataType: Currency" & vbCrLf & "FileName: V0010002    [MDB]", Row.Message)
        ' A smaller version that covers only Product comes first and loses.
        DD.CubesWithVariations(0).Version.Insert(0, NewVersion(3, 0.1, Product, Customer))
        Assert.Equal(2, LayoutAnalysis.GetLayoutAnalysisBlock(DD, Lay, NoFilters, Nothing, Blk).CubeVersion.VersionNumber)
        ' On Year and Product, Month and Year both cover Year once, so the smallest version wins.
        DD.CubesWithVariations(0).Version.Add(NewVersion(4, 0.9, Year, Product))
        Lay = NewLayout(Year, Product)
        ' The same block is moved into the new layout under its existing ID.
        Lay.Blocks.Add(Blk.ID, Blk)
        ' Among versions 1, 2 and 4, SizeLog 0.9 is below 1.2 and 2.5, so version 4 wins.
        Assert.Equal(4, LayoutAnalysis.GetLayoutAnalysisBlock(DD, Lay, NoFilters, Nothing, Blk).CubeVersion.VersionNumber)
    End Sub

    <Fact>
    Public Sub GetLayoutAnalysisBlock_ChoosesTheLargestOfEqualVersionsWhenTheBlockAllowsChanges()
        Dim Lay = NewLayout(Month, Product)
        Dim Blk = AddBlock(Lay, "C001")
        Blk.AllowChanges = True
        ' With AllowChanges the tie between versions 1 and 2 goes to the larger SizeLog, 2.5.
        Assert.Equal(1, LayoutAnalysis.GetLayoutAnalysisBlock(DD, Lay, NoFilters, Nothing, Blk).CubeVersion.VersionNumber)
    End Sub

    <Fact>
    Public Sub GetLayoutAnalysis_TakesTheLayoutAxesFromTheTargetBlock()
        ' A layout with no entities, so only a target block can supply axes.
        Dim Lay = NewLayout()
        Dim Blk = AddBlock(Lay, "C001")
        ' Without a target the version has more dimensions than the layout has axes.
        Assert.Equal(LayoutAnalysisTrafficLight.PossibleData,
                     LayoutAnalysis.GetLayoutAnalysisAll(DD, Lay, NoFilters, Nothing, Nothing)(Blk.ID).LayoutBlockTrafficLight)
        Dim Rows = LayoutAnalysis.GetLayoutAnalysisAll(DD, Lay, NoFilters, Nothing, Blk)
        ' With C001 as target the block meets its own axes, and the layout row, the lowest light
        ' of its one block, is Good too.
        Assert.Equal(LayoutAnalysisTrafficLight.Good, Rows(Blk.ID).LayoutBlockTrafficLight)
        Assert.Equal(LayoutAnalysisTrafficLight.Good, Rows(Guid.Empty).LayoutBlockTrafficLight)
        ' 18000 is Month 36 * Product 500 for the chosen version.
        Assert.Equal(18000, LayoutAnalysis.GetLayoutAnalysis(DD, Lay, NoFilters, Nothing, Blk).Size)
    End Sub

    <Fact>
    Public Sub Lights_EmptyDimensionAndUncoveredAxisGiveFaultInput()
        Dim Lay = NewLayout(Month, Product)
        Dim Blk = AddBlock(Lay, "C001", 1)
        ' An item count of 0 makes the version size 0 and gives FaultInput with Histogram 0; 500
        ' is restored before the second case.
        DD.GetEntity(Product).CoreEntity.ItemNumber = 0
        Dim Row = LayoutAnalysis.GetLayoutAnalysisBlock(DD, Lay, NoFilters, Nothing, Blk)
        Assert.Equal(LayoutAnalysisTrafficLight.FaultInput, Row.LayoutBlockTrafficLight)
        Assert.Equal(0, Row.Histogram)

        DD.GetEntity(Product).CoreEntity.ItemNumber = 500
        ' C001 has no Customer dimension, so the block misses the axis and the layout row, taking
        ' its lowest block light, is FaultInput too.
        Lay = NewLayout(Customer)
        Blk = AddBlock(Lay, "C001", 0)
        Dim Rows = LayoutAnalysis.GetLayoutAnalysisAll(DD, Lay, NoFilters, Nothing, Nothing)
        Assert.Equal(LayoutAnalysisTrafficLight.FaultInput, Rows(Guid.Empty).LayoutBlockTrafficLight)
        Assert.Equal(LayoutAnalysisTrafficLight.FaultInput, Rows(Blk.ID).LayoutBlockTrafficLight)
    End Sub

    <Fact>
    Public Sub Sizes_SelectedTakesTheSmallerCountAsAPercentageOfTheItemProduct()
        Dim Lay = NewLayout(Month, Product)
        Dim Blk = AddBlock(Lay, "C001")
        Dim HereFilters As New ClientFilters
        ' Month sits in Selections and Product in Pages, with counts for both entities in both
        ' tables.
        HereFilters.Selections("DB") = New List(Of UserSelection) From {New UserSelection With {.EntityIdx = Month}}
        HereFilters.Pages("DB") = New List(Of UserSelection) From {New UserSelection With {.EntityIdx = Product}}
        Dim SelCount As New ActiveCount, PageCount As New ActiveCount
        SelCount.data(Month) = 4
        SelCount.data(Product) = 20
        PageCount.data(Month) = 10
        PageCount.data(Product) = 5
        HereFilters.ActiveCountSelection("DB") = SelCount
        HereFilters.ActiveCountPages("DB") = PageCount
        Dim Row = LayoutAnalysis.GetLayoutAnalysisBlock(DD, Lay, HereFilters, Nothing, Blk)
        Assert.Equal(36 * 500, Row.Size)
        ' The smaller count per entity is taken: Month min(4, 10) = 4 and Product min(20, 5) = 5,
        ' so 20 / 18000 * 100 is about 0.111 percent.
        Assert.Equal(4 * 5 / 18000 * 100, Row.SizeSelected, 9)
    End Sub

    <Fact>
    Public Sub Analysis_GivesNothingWithoutBlocksOrForANonInfocubeBlock()
        Dim Lay = NewLayout(Month)
        Dim Plain As New Block
        ' With no blocks both layout-wide calls give Nothing; the plain Block has BlockType None
        ' and gives Nothing whether or not it is in the layout.
        Assert.Null(LayoutAnalysis.GetLayoutAnalysisAll(DD, Lay, NoFilters, Nothing, Nothing))
        Assert.Null(LayoutAnalysis.GetLayoutAnalysis(DD, Lay, NoFilters, Nothing, Nothing))
        Assert.Null(LayoutAnalysis.GetLayoutAnalysisBlock(DD, Lay, NoFilters, Nothing, Plain))
        Lay.Blocks.Add(Plain.ID, Plain)
        Assert.Null(LayoutAnalysis.GetLayoutAnalysisBlock(DD, Lay, NoFilters, Nothing, Plain))
    End Sub

    ' KeepPrimaryEnts

    <Fact>
    Public Sub KeepPrimaryEnts_KeepsEachTreesLeastAggregateLevelAndTreeZeroEntities()
        Dim Ents As New List(Of Integer) From {Year, Month, Product}
        LayoutAnalysis.KeepPrimaryEnts(DD, Ents)
        ' Year is dropped as the more aggregate level over Month in tree 1, Product stays as a
        ' tree 0 entity, and the remaining order is kept.
        Assert.Equal({Month, Product}, Ents)
    End Sub

End Class
