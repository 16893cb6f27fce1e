Namespace ELDATIA
Partial Public Class WelroNor
    ''' <summary>
    ''' Contract for the add-in's settings. The interface fixes only names and types; it sets no
    ''' defaults or ranges, so every implementation must supply its own.
    ''' </summary>
    Public Interface ELDATIASettings

        ''' <summary>
        ''' The angle members keep the base as a Double, the direction as a Boolean flag and the
        ''' units as a bare Integer; no named set of values backs that Integer, so implementations
        ''' and callers must agree on what each number means.
        ''' </summary>
        Property ELDATIAConfig_AngleBase As Double
        Property ELDATIAConfig_AngleDirAsAcad As Boolean
        Property ELDATIAConfig_AngleUnits As Integer
        Property ELDATIAConfig_AutoRegen As Boolean
        Property ELDATIAConfig_AutoSave As Boolean
        ''' <summary>
        ''' Integer, whereas ELDATIAImport_Tolerance is a Double.
        ''' </summary>
        Property ELDATIAConfig_CheckLastPathTolerance As Integer
        Property ELDATIAConfig_Schema As String
        ''' <summary>
        ''' Held as one string; its list format is up to the implementation.
        ''' </summary>
        Property ELDATIAConfig_CheckLastPathToleranceIgnoreGewerke As String
        Property ELDATIAConfig_LastSelected As String
        Property ELDATIAConfig_MdbFullFileName As String
        Property ELDATIAConfig_Xref2EldatiaView As Boolean
        Property ELDATIAConfig_Xref2DB As Boolean

        Property ELDATIAErrObjLayer_Area As String
        Property ELDATIAErrObjLayer_Label As String
        ''' <summary>
        ''' The two colours are Short, unlike the other whole-number settings, so an implementation
        ''' that stores them as Integer must narrow on read, and a stored value outside the Short
        ''' range raises an overflow when converted.
        ''' </summary>
        Property ELDATIAErrObjLayerColor_Area As Short
        Property ELDATIAErrObjLayerColor_Label As Short

        Property ELDATIAImport_Hatch2OutlineSegDist As Double
        Property ELDATIAImport_SaveToDB As Boolean
        Property ELDATIAImport_ShowErrors As Boolean
        Property ELDATIAImport_ShowErrorsExtended As Boolean
        Property ELDATIAImport_SaveToELDATIAView As Boolean
        ''' <summary>
        ''' This name has no underscore after the Import prefix, so code that finds members by the
        ''' "ELDATIAImport_" prefix will not include it.
        ''' </summary>
        Property ELDATIAImportMultiplePath As String

        Property ELDATIAMain_PanMinimized_AddFunc As Boolean
        Property ELDATIAMain_PanMinimized_Config As Boolean
        Property ELDATIAMain_PanMinimized_Plot As Boolean
        Property ELDATIAImport_Tolerance As Double

        Property ELDATIAPlotFunctions_ZoomFactor As Double
        Property ELDATIAPlotFunctions_LayoutName As String
        Property ELDATIAPlotFunctions_FileExtension As String
        Property ELDATIAPlotFunctions_MarkerBlockName As String
        Property ELDATIAPlotFunctions_MarkerLayerName As String
        Property ELDATIAPlotFunctions_MarkerCreate As Boolean
        Property ELDATIAPlotFunctions_MarkerScale As Double
        ''' <summary>
        ''' Both indices are plain Integers with no bounds here, so a consumer using them to pick an
        ''' entry must check them against its list first.
        ''' </summary>
        Property ELDATIAPlotFunctions_ZoomScaleTypeSelIndex As Integer
        Property ELDATIAPlotFunctions_ZoomToSelIndex As Integer

        Property ELDATIAAddFunc_RoomAreaDiffPercent As Double

        ''' <summary>
        ''' The two counts are independent, so nothing here stops the allowed fails from exceeding
        ''' the number of passes.
        ''' </summary>
        Property ELDATIAImport_RayNumberOfPasses As Integer
        Property ELDATIAImport_RayNumberOfAllowedFails As Integer

        Property ELDATIAConfig_CheckDwgNames As Boolean
        Property ELDATIAConfig_WriteGeometrytable As Boolean

        Property ELDATIAImport_IgnoreXRefErrors As Boolean

        Property ELDATIAImport_SaveXrefs As Boolean

    End Interface

End Class
End Namespace
