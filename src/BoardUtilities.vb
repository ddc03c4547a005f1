Namespace Global.BoardUtilities

    ' In rising order: a layout takes the lowest light of its blocks.
    Public Enum LayoutAnalysisTrafficLight
        FaultInput
        PossibleData
        Good
    End Enum

    ''' <summary>
    ''' One analysis result, either for one block or for the whole layout, which the tests find
    ''' under Guid.Empty.
    ''' </summary>
    Public Class LayoutBlockParams
        Public LayoutBlockTrafficLight As LayoutAnalysisTrafficLight
        Public Logic As Boolean
        Public CubeName As String
        Public CubeVersion As BoardSharedStructures.CubeVersion
        Public CubeDescription As String
        Public DataType As String
        Public Size As Double
        Public SizeSelected As Double
        Public Ratio As Double
        ''' <summary>
        ''' Stored as a Byte, so 0 to 255; the tests expect values from 0 up to 100.
        ''' </summary>
        Public Histogram As Byte
        Public Message As String
    End Class

End Namespace
