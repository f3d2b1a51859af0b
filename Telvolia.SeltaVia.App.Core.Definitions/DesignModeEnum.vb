''' <summary>
''' The designer's current view: none yet, app design, the transformer, an app's mapping, or the
''' mapping of a data list.
''' </summary>
Public Enum DesignModeEnum
    None2
    Design
    Transformer
    Mapping
    DataListMappingEditor
End Enum
