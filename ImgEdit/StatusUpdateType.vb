''' <summary>
''' Enumerates the types of status events that are raised by the annotation object.
''' </summary>
Public Enum StatusUpdateType
    ''' <summary>
    ''' The values count from 0 in this order, so reordering changes them.
    ''' </summary>
    ObjectRotated
    ObjectMoved
    ObjectDeleted
    SurfaceZoomChanged
    FileLoaded
    FileSaved
    SelectionChanged
End Enum 'StatusUpdateType
