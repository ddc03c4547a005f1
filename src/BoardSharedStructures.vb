Namespace Global.BoardSharedStructures

    Public Class DataDictionary
        ' Keyed by Entity.Idx.
        Public Entities As New Dictionary(Of Integer, Entity)
        Public CubesWithVariations As New List(Of Cube)

        ''' <summary>
        ''' The Dictionary indexer throws KeyNotFoundException for an Idx that was never added, so
        ''' callers must pass only indexes present in Entities.
        ''' </summary>
        Public Function GetEntity(Idx As Integer) As Entity
            Return Entities(Idx)
        End Function

        Public ReadOnly Property HasReplication As Boolean
            Get
                ' Stops at the first entity with a positive IdxOriginal or IdxReplicated; zero or
                ' negative values count as no link, and an empty dictionary gives False.
                For Each Ent In Entities.Values
                    If Ent.IdxOriginal > 0 OrElse Ent.IdxReplicated > 0 Then
                        Return True
                    End If
                Next
                Return False
            End Get
        End Property
    End Class

    Public Class Entity
        Public Idx As Integer
        Public Description As String
        ' 0 means the entity is in no tree.
        Public Tree As Integer
        ''' <summary>
        ''' In the tests Month2 sets this to Month's index, linking a replicated entity to its
        ''' original.
        ''' </summary>
        Public IdxOriginal As Integer
        Public IdxReplicated As Integer
        Public Enabled As Boolean
        Public AllowUserView As Boolean
        ''' <summary>
        ''' The tests take a version's Size as the product of its dimensions' ItemNumber values,
        ''' e.g. Month 36 * Product 500 = 18000, and a 0 there gives FaultInput.
        ''' </summary>
        Public CoreEntity As New CoreEntity
        ' The levels above and below this one in its tree.
        Public MoreAggregate As New List(Of Entity)
        Public LessAggregate As New List(Of Entity)
    End Class

    Public Class CoreEntity
        Public ItemNumber As Long
    End Class

    Public Class Cube
        Public Name As String
        Public DataType As String
        Public Version As New List(Of CubeVersion)
    End Class

    Public Class CubeVersion
        Public VersionNumber As Integer
        ' 0 is MDB, anything else RDB.
        Public ProtocolIdx As Integer
        ''' <summary>
        ''' Ranks versions that cover the layout equally well: the tests expect the smallest SizeLog
        ''' to win, or the largest when the block's AllowChanges is True.
        ''' </summary>
        Public SizeLog As Double
        Public Dimensions As New List(Of CubeDimension)
    End Class

    Public Class CubeDimension
        Public EntityIdx As Integer
    End Class

    Public Class CoreLayout
        Public DatabaseName As String
        Public Entities As New List(Of LayoutEntity)
        Public References As New List(Of UserSelection)
        ' Keyed by Block.ID.
        Public Blocks As New Dictionary(Of Guid, Block)

        Public ReadOnly Property AllEntities As List(Of Integer)
            Get
                ' Duplicate layout entries collapse to one index, kept in first-seen order; a new
                ' list is built on each read, so changing it leaves Entities as it was.
                Return Entities.Select(Function(LayEnt) LayEnt.EntityIdx).Distinct().ToList()
            End Get
        End Property
    End Class

    Public Class LayoutEntity
        Public EntityIdx As Integer
    End Class

    Public Enum BlockType
        None
        Infocube
    End Enum

    Public Class Block
        ''' <summary>
        ''' A fresh Guid per instance; blocks are stored in CoreLayout.Blocks under this value.
        ''' </summary>
        Public ID As Guid = Guid.NewGuid()
        Public BlockType As BlockType
        Public Position As Integer
        Public AllowChanges As Boolean
        Public DetailBy As Entity
        Public TotalBy As New List(Of Entity)
        ''' <summary>
        ''' In the tests, setting ReferAIdx to Month on a block puts Month into that block's axis
        ''' product.
        ''' </summary>
        Public ReferAIdx As Integer
        Public ReferBIdx As Integer
        Public ReferCIdx As Integer

        Public ReadOnly Property DetailByIdx As Integer
            Get
                ' Gives 0 when no DetailBy entity is set, so callers get an index without a null
                ' check.
                If IsNothing(DetailBy) Then
                    Return 0
                End If
                Return DetailBy.Idx
            End Get
        End Property

        Public ReadOnly Property TotalByIdxs As List(Of Integer)
            Get
                ' Builds a new list on each read; adding to it doesn't change TotalBy.
                Return TotalBy.Select(Function(Ent) Ent.Idx).ToList()
            End Get
        End Property
    End Class

    Public Class InfocubeBlock
        Inherits Block
        Public CubeName As String

        Public Sub New()
            ' A plain Block keeps BlockType None, for which the tests expect the analysis methods
            ' to give Nothing.
            BlockType = BlockType.Infocube
        End Sub
    End Class

    Public Class UserSelection
        Public EntityIdx As Integer
        Public ElementsList As New List(Of String)
    End Class

    Public Class ClientFilters
        ' Each table is keyed by database name. Selections and Pages hold a
        ' List(Of UserSelection), the two counts an ActiveCount.
        Public Selections As New Hashtable
        Public Pages As New Hashtable
        Public ActiveCountSelection As New Hashtable
        Public ActiveCountPages As New Hashtable
    End Class

    Public Class ActiveCount
        ' Entity index to its count of active elements.
        Public data As New Dictionary(Of Integer, Long)

        ''' <summary>
        ''' Needed because the indexer below returns 0 for a missing entity, which can't be told
        ''' apart from a stored count of 0.
        ''' </summary>
        Public Function Contains(EntityIdx As Integer) As Boolean
            Return data.ContainsKey(EntityIdx)
        End Function

        Default Public ReadOnly Property Item(EntityIdx As Integer) As Long
            Get
                ' 0 for an entity with no count.
                Return data.GetValueOrDefault(EntityIdx)
            End Get
        End Property
    End Class

End Namespace
