''' <summary>
''' Kind of demo or industry-template package fetched by TelvoliaService.GetSpecialPackages.
''' </summary>
Public Enum SpecialPackagesTypeEnum
    App
    DataLists
End Enum
