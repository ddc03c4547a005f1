' Shows a caller filling a DataDictionary, a CoreLayout and ClientFilters by hand and
' printing what LayoutAnalysis computes from them.
Module Program

    ''' <summary>
    ''' Returns an enabled, user-visible entity with its item count on CoreEntity; it still has to
    ''' be added to DataDictionary.Entities and linked to its tree levels.
    ''' </summary>
    Function NewEntity(Idx As Integer, Description As String, Tree As Integer, ItemNumber As Long) As Entity
        Dim Ent As New Entity With {.Idx = Idx, .Description = Description, .Tree = Tree, .Enabled = True, .AllowUserView = True}
        Ent.CoreEntity.ItemNumber = ItemNumber
        Return Ent
    End Function

    ''' <summary>
    ''' One CubeDimension per given index, in argument order; with no indexes the version has no
    ''' dimensions.
    ''' </summary>
    Function NewVersion(VersionNumber As Integer, SizeLog As Double, ParamArray EntityIdxs() As Integer) As CubeVersion
        Dim Ver As New CubeVersion With {.VersionNumber = VersionNumber, .SizeLog = SizeLog}
        For Each EntIdx In EntityIdxs
            Ver.Dimensions.Add(New CubeDimension With {.EntityIdx = EntIdx})
        Next
        Return Ver
    End Function

    Sub PrintRow(Title As String, Row As LayoutBlockParams)
        Console.WriteLine($"  {Title}: {Row.LayoutBlockTrafficLight}, Size {Row.Size}, SizeSelected {Row.SizeSelected}, Ratio {Row.Ratio}, Histogram {Row.Histogram}, {Row.CubeDescription}")
        ' A Nothing message stays Nothing through the null-conditional Replace and prints empty;
        ' line breaks become " | " to keep each row on one line.
        Console.WriteLine($"    Message: {Row.Message?.Replace(vbCrLf, " | ")}")
    End Sub

    Sub Main()
        Dim Year = NewEntity(1, "Year", 1, 3)
        Dim Month = NewEntity(2, "Month", 1, 36)
        Dim Product = NewEntity(3, "Product", 0, 500)
        Dim Customer = NewEntity(4, "Customer", 0, 200)
        Customer.AllowUserView = False
        ' The tree link is written on both entities; neither list is filled from the other.
        Year.LessAggregate.Add(Month)
        Month.MoreAggregate.Add(Year)

        Dim DD As New DataDictionary
        For Each Ent In {Year, Month, Product, Customer}
            ' Keyed by Idx for GetEntity; a repeated Idx would make Dictionary.Add throw.
            DD.Entities.Add(Ent.Idx, Ent)
        Next
        Dim C001 As New Cube With {.Name = "C001", .DataType = "Currency"}
        C001.Version.Add(NewVersion(1, 2.5, Month.Idx, Product.Idx))
        C001.Version.Add(NewVersion(2, 1.2, Year.Idx, Product.Idx))
        Dim C002 As New Cube With {.Name = "C002", .DataType = "Integer"}
        C002.Version.Add(NewVersion(1, 0.8, Customer.Idx))
        DD.CubesWithVariations.AddRange({C001, C002})

        ' "DB" is also the key used in the ClientFilters tables below.
        Dim CoreLay As New CoreLayout With {.DatabaseName = "DB"}
        CoreLay.Entities.Add(New LayoutEntity With {.EntityIdx = Year.Idx})
        CoreLay.Entities.Add(New LayoutEntity With {.EntityIdx = Product.Idx})

        Console.WriteLine("1. GetLayoutCubes with no blocks: " &
                          String.Join(", ", LayoutAnalysis.GetLayoutCubes(DD, CoreLay).Select(Function(c) c.Name)))

        Dim Block1 As New InfocubeBlock With {.CubeName = "C001", .Position = 0}
        Dim Block2 As New InfocubeBlock With {.CubeName = "C002", .Position = 1}
        ' Each block goes in under the ID it made when constructed, so row keys from the analysis
        ' find it again.
        CoreLay.Blocks.Add(Block1.ID, Block1)
        CoreLay.Blocks.Add(Block2.ID, Block2)
        Console.WriteLine("2. GetLayoutAxes, IsDataFlow False: " & String.Join(", ", LayoutAnalysis.GetLayoutAxes(DD, CoreLay, False).Select(Function(Idx) DD.GetEntity(Idx).Description)))
        Console.WriteLine("   GetLayoutAxes, IsDataFlow True: " & String.Join(", ", LayoutAnalysis.GetLayoutAxes(DD, CoreLay, True).Select(Function(Idx) DD.GetEntity(Idx).Description)))

        Dim HereFilters As New ClientFilters
        Dim ProductSelection As New UserSelection With {.EntityIdx = Product.Idx}
        ProductSelection.ElementsList.AddRange({"P1", "P2"})
        HereFilters.Selections("DB") = New List(Of UserSelection) From {ProductSelection}
        Dim SelectionCount As New ActiveCount
        ' Two active Products, matching the two listed elements.
        SelectionCount.data(Product.Idx) = 2
        HereFilters.ActiveCountSelection("DB") = SelectionCount

        Console.WriteLine("3. GetLayoutAnalysisAll:")
        For Each Row In LayoutAnalysis.GetLayoutAnalysisAll(DD, CoreLay, HereFilters, Nothing, Nothing)
            ' The summary row comes back under Guid.Empty, which CoreLay.Blocks doesn't hold, so
            ' it is printed as "Layout" rather than looked up; DirectCast holds since both blocks
            ' are InfocubeBlock.
            PrintRow(If(Row.Key = Guid.Empty, "Layout", CoreLay.Blocks(Row.Key).Position & " " & DirectCast(CoreLay.Blocks(Row.Key), InfocubeBlock).CubeName), Row.Value)
        Next

        Console.WriteLine("4. GetLayoutAnalysisBlock and GetLayoutAnalysis:")
        ' Nothing as the last argument means no target block; the tests show a target block
        ' supplying the layout's axes.
        PrintRow("C001 block", LayoutAnalysis.GetLayoutAnalysisBlock(DD, CoreLay, HereFilters, Nothing, Block1))
        PrintRow("Layout", LayoutAnalysis.GetLayoutAnalysis(DD, CoreLay, HereFilters, Nothing, Nothing))

        Dim Ents As New List(Of Integer) From {Year.Idx, Month.Idx, Product.Idx}
        ' Changed in place: Year goes as the more aggregate level over Month, and Product, in no
        ' tree, stays.
        LayoutAnalysis.KeepPrimaryEnts(DD, Ents)
        Console.WriteLine("5. KeepPrimaryEnts of Year, Month, Product: " & String.Join(", ", Ents.Select(Function(Idx) DD.GetEntity(Idx).Description)))
    End Sub

End Module
