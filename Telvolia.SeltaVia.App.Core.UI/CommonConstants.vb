' Maps text size and alignment enum values to German display labels for the UI.
Imports System.Collections.Generic
Imports DalnoFen.Types
Public Class CommonConstants
    ''' <summary>
    ''' Each read builds a fresh dictionary, so a caller can modify its copy without affecting other
    ''' callers.
    ''' </summary>
    Public Shared ReadOnly Property TextSizes As Dictionary(Of TextSizeEnum, String)
        Get
            Return New Dictionary(Of TextSizeEnum, String) From {
        {TextSizeEnum.Smaller, "Kleiner"},
        {TextSizeEnum.Small, "Klein"},
        {TextSizeEnum.Normal, "Normal"},
        {TextSizeEnum.Large, "Groß"},
        {TextSizeEnum.Larger, "Größer"}
    }
        End Get
    End Property

    Public Shared ReadOnly Property Alignments As Dictionary(Of TextAlignmentEnum, String)
        Get
            Return New Dictionary(Of TextAlignmentEnum, String) From {
        {TextAlignmentEnum.Left, "Links"},
        {TextAlignmentEnum.Center, "Mitte"},
        {TextAlignmentEnum.Right, "Rechts"}
    }
        End Get
    End Property


End Class
