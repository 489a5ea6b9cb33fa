''' <summary>
''' What DetectObjectData found in a drawing: the storage kind and the two flags it is made from.
''' </summary>
Public Class OdDetectionResult

    Public Property Storage As OdStorageMode
    Public Property HasIrdDictionary As Boolean
    Public Property HasXData As Boolean

End Class
