''' <summary>
''' The standard mapping kinds offered for a new app mapping. The values are those of
''' DalnoFen.Types.MappingTypes, so a value converts to the mapping's MappingType unchanged.
''' </summary>
Public Enum MappingTypeEnum
    Result = DalnoFen.Types.MappingTypes.Result
    Task = DalnoFen.Types.MappingTypes.Task
End Enum
