' Turns configuration rows and source drawing entities into typed import results. The row classes
' for configuration, Gewerk, additional function and attribute check are filled in one of two
' ways: from DataRows through their shared init functions, or by JSON deserialization followed by
' the instance init subs. An ELDATIASelectFilter built from a Gewerk item selects source geometry
' and label entities by layer and entity type. createEldatiaObj then turns each source entity into
' point, line, area or error results, whose generated entities sit on a destination layer in the
' same owner block as the source. Line and area results keep sampled points, area and extents in
' XRef-transformed coordinates, which the point-in-area, duplicate-ID and extents methods rely on,
' while the stored entities are transformed back. Attribute translation items, the shared
' AddFuncItems list and the shared mmath tolerance, which each geometric test overwrites, are
' state shared across calls.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Colors
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn

Namespace ELDATIA
Partial Public Class WelroNor
    ''' <summary>
    ''' Registered application name written at the head of every XData buffer built in this file,
    ''' and also used as the Kategorie attribute value of error-mark blocks. XData under an
    ''' application name is only accepted once that name is registered in the drawing's RegApp
    ''' table. When the assignment throws, saveEedData logs it and returns False, while setEedValues
    ''' swallows the failure.
    ''' </summary>
    Public Const EldatiaEedAppName As String = "ELDATIA"
    ''' <summary>
    ''' Name/value separator used by ELDATIAResultAttItem.getAsDbSql, and block/tag separator in
    ''' ELDATIAAttTranslateItem.getSearchKey. Because it separates names from values, every ':' in
    ''' an attribute name is replaced with '_' before use, so a tag 'A:B' is emitted as 'A_B'.
    ''' </summary>
    Public Const EldatiaDbSep01 As String = ":"
    ''' <summary>
    ''' Visual Basic has no escape sequences, so this is the two-character text backslash plus 'n',
    ''' not a line break. It ends every name/value pair in getAsDbSql.
    ''' ELDATIAResultPoint.getAttributesSqlStr also puts it once in front, so the stored text starts
    ''' and ends with it whenever at least one attribute exists.
    ''' </summary>
    Public Const EldatiaDbSep02 As String = "\n"
    Public Const HelpLink As String = "http://www.help.example/rkvview/kurzbeschreibungen?tag=ELDATIA"
    ''' <summary>
    ''' Result table names carrying a %SCHEMA% placeholder, which is left unexpanded here.
    ''' getDataTableName indexes this array by GewerkType minus one, so the first three entries must
    ''' stay in point, line, area order; for example GewerkType 2 yields the second entry.
    ''' </summary>
    Public Shared ELDATIADataTableNames() As String = New String() {"%SCHEMA%T_ITEMS_POINT", _
                             "%SCHEMA%T_ITEMS_LINE", _
                             "%SCHEMA%T_ITEMS_AREA", _
                             "%SCHEMA%T_ADDFUNC", _
                             "%SCHEMA%T_ITEMS_DRAWING_REF", _
                             "%SCHEMA%T_ITEMS_GEOM"}
    ''' <summary>
    ''' Table names using the same %SCHEMA% placeholder. Besides the three result tables, the list
    ''' holds configuration, Gewerk, additional-function and attribute-check tables.
    ''' </summary>
    Public Shared ELDATIATablesCheckArr() As String = New String() {"%SCHEMA%T_ITEMS_POINT", _
                                                      "%SCHEMA%T_ITEMS_LINE", _
                                                      "%SCHEMA%T_ITEMS_AREA", _
                                                      "%SCHEMA%T_CONFIG_UEBERNAHME_BESCHREIB", _
                                                      "%SCHEMA%T_CONFIG_UEBERNAHME_DEFINITION", _
                                                      "%SCHEMA%T_GEWERK", _
                                                      "%SCHEMA%T_ADDFUNC", _
                                                      "%SCHEMA%T_CHECKATTRIBUTEVALUES"}
    Public Shared ELDATIAViewsCheckArr() As String = New String() {"%SCHEMA%Q_BLOCKATTTRANSLATE"}
#Region " Konfigurations-Classes zur Aufnahme der jeweiligen Konfigurationstabellendaten-Zeilen "

    ''' <summary>
    ''' Wrapper for JSON input whose 'table' array holds configuration rows. Items created this way
    ''' skip the shared init(Row) function, so ConfigRow stays Nothing and the instance init sub has
    ''' to normalize isTemplateUebernahme afterwards.
    ''' </summary>
    Public Class JSonConfigList
        <Newtonsoft.Json.JsonProperty("table")>
        Public Property Table As List(Of ELDATIAConfigItem)
    End Class
    ''' <summary>
    ''' Same wrapper for Gewerk rows. After deserialization each item's instance init sub has to
    ''' run, because GewerkType is derived there from the is_* flags and is not carried by any of
    ''' the JsonProperty names.
    ''' </summary>
    Public Class JSonGewerkList
        <Newtonsoft.Json.JsonProperty("table")>
        Public Property Table As List(Of ELDATIAGewerkItem)
    End Class
    ''' <summary>
    ''' Same wrapper for additional-function rows. ELDATIAAddFuncItem declares no JsonProperty
    ''' names, so the deserializer can only match its public field names.
    ''' </summary>
    Public Class JSonAddFuncList
        <Newtonsoft.Json.JsonProperty("table")>
        Public Property Table As List(Of ELDATIAAddFuncItem)
    End Class
    ''' <summary>
    ''' One configuration row. init(Row) returns a filled item or Nothing. The JSON path fills the
    ''' JsonProperty members directly and needs init() afterwards.
    ''' </summary>
    Public Class ELDATIAConfigItem
        ''' <summary>
        ''' Source DataRow, set only by the shared init(Row) function; it stays Nothing for items
        ''' that come from JSON.
        ''' </summary>
        Public ConfigRow As DataRow = Nothing

        <Newtonsoft.Json.JsonProperty("config_id")>
        Public ConfigID As Integer = -1
        <Newtonsoft.Json.JsonProperty("config_name1")>
        Public ConfigName As String = ""
        <Newtonsoft.Json.JsonProperty("config_name2")>
        Public ConfigDesc As String = ""

        <Newtonsoft.Json.JsonProperty("cad_structure")>
        Public Property CadStructure As String

        <Newtonsoft.Json.JsonProperty("dwfexport_enable")>
        Public ExportDwfEnabled As Boolean = False
        <Newtonsoft.Json.JsonProperty("dwfexport_blockname")>
        Public ExportDwfBlockName As String = ""
        <Newtonsoft.Json.JsonProperty("dwfexport_blocklayer")>
        Public ExportDwfBlockLayer As String = ""
        <Newtonsoft.Json.JsonProperty("dwfexport_blockpath")>
        Public Property DwfExportBlockPath As String
        <Newtonsoft.Json.JsonProperty("dwfexport_ctbfilename")>
        Public ExportDwfCtb As String = ""
        <Newtonsoft.Json.JsonProperty("dwfexport_istemplate")>
        Public isTemplateUebernahme As Boolean? = False

        <Newtonsoft.Json.JsonProperty("execute_addfuncs")>
        Public Execute_AddFuncIDs As String = ""

        Public Sub init()
            If isTemplateUebernahme Is Nothing Then isTemplateUebernahme = False
        End Sub
        ''' <summary>
        ''' Builds an item from a DataRow. Mandatory columns (CONFIG_ID, both names, the DwfExport_*
        ''' fields) are read without guards, so a missing column or an unconvertible DBNull throws,
        ''' is logged as Verbose and yields Nothing. The optional columns Execute_AddFuncs and
        ''' DwfExport_isTemplate are tolerated when absent. Only rows with a positive ID and a name
        ''' that is not blank after trimming are returned.
        ''' </summary>
        Public Shared Function init(ByRef Row As DataRow) As ELDATIAConfigItem
            Dim RetVal As ELDATIAConfigItem = Nothing
            Dim I As New ELDATIAConfigItem
            Try
                I.ConfigRow = Row

                ' Implicit conversion of the column value. A DBNull throws here and rejects the
                ' whole row through the outer Catch.
                I.ConfigID = Row("CONFIG_ID")
                I.ConfigName = Row("CONFIG_NAME1").ToString.Trim
                I.ConfigDesc = Row("CONFIG_NAME2").ToString.Trim

                ' CType to Boolean accepts Boolean and numeric values but throws on DBNull, which
                ' also rejects the row.
                I.ExportDwfEnabled = CType(Row.Item("DwfExport_Enable"), Boolean)
                I.ExportDwfBlockName = Row.Item("DwfExport_BlockName").ToString
                I.ExportDwfBlockLayer = Row.Item("DwfExport_BlockLayer").ToString
                I.ExportDwfCtb = Row.Item("DwfExport_CtbFileName").ToString
                ' The column is optional. When it does not exist, the exception is discarded and
                ' Execute_AddFuncIDs keeps its empty default.
                Try
                    I.Execute_AddFuncIDs = Row.Item("Execute_AddFuncs").ToString
                Catch ex As Exception
                End Try

                ' Existence is tested by a case-insensitive scan of the column names instead of by
                ' catching the exception that indexing a missing column raises.
                ' 'DWFEXPORT_ISTEMPLATE' and 'DwfExport_isTemplate' both count as present.
                Dim IsTemplateExist As Boolean = False
                For Each Col As DataColumn In Row.Table.Columns
                    If Col.ColumnName.ToLower = "DwfExport_isTemplate".ToLower Then
                        IsTemplateExist = True
                        Exit For
                    End If
                Next
                If IsTemplateExist Then
                    ' An existing column never returns Nothing from Item, so DBNull is the case
                    ' that matters. A DBNull value and a missing column both end as False.
                    If Not Row.Item("DwfExport_isTemplate") Is Nothing AndAlso Not TypeOf Row.Item("DwfExport_isTemplate") Is DBNull Then
                        I.isTemplateUebernahme = CBool(Row.Item("DwfExport_isTemplate"))
                    Else
                        I.isTemplateUebernahme = False
                    End If
                Else
                    I.isTemplateUebernahme = False
                End If
                ' Example: CONFIG_ID 0, or a CONFIG_NAME1 made only of blanks (trimmed to an empty
                ' string), returns Nothing even though every column was read.
                If I.ConfigID > 0 AndAlso I.ConfigName.Length > 0 Then RetVal = I

            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Fehler bei Auswerten der Datenzeile für ConfigItem", "TORTERIO.ELDATIA.ELDATIAConfigDb.ELDATIAConfigItem.Init", ex, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
            End Try
            Return RetVal
        End Function
        ''' <summary>
        ''' Display text: a name 'Basis' with description 'Standard' gives 'Basis (Standard)'. An
        ''' empty description still yields the parentheses, as in 'Basis ()'.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ConfigName & " (" & ConfigDesc & ")"
        End Function

    End Class

    ''' <summary>
    ''' Class represents a database table entry of table 'T_UEBERNAHME_DEFINITION',
    ''' or 'T_GEWERK'
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ELDATIAGewerkItem
        ''' <summary>
        ''' Source DataRow, set only by the shared init(Row) function; Nothing for items created
        ''' from JSON.
        ''' </summary>
        Public GewerkRow As DataRow = Nothing
        <System.ComponentModel.DisplayName("Gewerk-ID")>
        <Newtonsoft.Json.JsonProperty("Gewerk_ID")>
        Public Property GewerkID As Integer = -1
        <System.ComponentModel.DisplayName("Gewerk-Obergruppe")>
        <Newtonsoft.Json.JsonProperty("Gewerk_Obergruppe")>
        Public Property GewerkObergruppe As String = ""
        <System.ComponentModel.DisplayName("Gewerk-Untergruppe")>
        <Newtonsoft.Json.JsonProperty("Gewerk_Untergruppe")>
        Public Property GewerkUntergruppe As String = ""

        <Newtonsoft.Json.JsonProperty("is_Point")>
        Public GewerkTypeIsPoint As Boolean = False
        <Newtonsoft.Json.JsonProperty("is_Line")>
        Public GewerkTypeIsLine As Boolean = False
        <Newtonsoft.Json.JsonProperty("is_Area")>
        Public GewerkTypeIsArea As Boolean = False
        ''' <summary>
        ''' Derived geometry type, not read from a column of its own: 1 point, 2 line, 3 area or
        ''' room, and -1 until an init routine finds a set flag. Both init routines rank area/room
        ''' above line and line above point, so a row flagged as both line and area becomes 3. The
        ''' value drives getDataTableName and ELDATIASelectFilter.pGeomType.
        ''' </summary>
        Public GewerkType As Integer? = -1 '1 = punkt; 2 = linie, 3 = flaeche
        <Newtonsoft.Json.JsonProperty("isRoom")>
        Public GewerkTypeIsRoom As Boolean = False

        <Newtonsoft.Json.JsonProperty("TO_LAYER")>
        Public ELDATIAResultLayerName As String = ""
        <Newtonsoft.Json.JsonProperty("TO_SDF")>
        Public SDFResultName As String = ""

        <System.ComponentModel.DisplayName("Objektlayer")>
        <Newtonsoft.Json.JsonProperty("OBJECTLAYER")>
        Public Property ImportGeomLayerNames As String = ""
        <System.ComponentModel.DisplayName("Objekt Typ")>
        <Newtonsoft.Json.JsonProperty("OBJECTTYP")>
        Public Property ImportGeomObjectName As String = ""
        <System.ComponentModel.DisplayName("Objekt ID- Layer")>
        <Newtonsoft.Json.JsonProperty("OBJECT_IDLAYER")>
        Public Property ImportLabelLayerNames As String = ""
        <System.ComponentModel.DisplayName("Objekt ID- Typ")>
        <Newtonsoft.Json.JsonProperty("OBJECT_IDTYP")>
        Public Property ImportLabelObjectName As String = ""
        <System.ComponentModel.DisplayName("Objekt ID- Attribut")>
        <Newtonsoft.Json.JsonProperty("OBJECT_IDVAR")>
        Public Property ImportIDVar As String = ""
        <System.ComponentModel.DisplayName("Objekt ID- Attribut (HID)")>
        <Newtonsoft.Json.JsonProperty("OBJECT_IDVAR_HID")>
        Public Property ImportIDVar_HID As String = ""

        <Newtonsoft.Json.JsonProperty("DwfExport_Enable")>
        Public ExportDwfEnabled As Boolean = False
        <Newtonsoft.Json.JsonProperty("DwfExport_BlockName")>
        Public ExportDwfBlockName As String = ""
        <Newtonsoft.Json.JsonProperty("DwfExport_BlockLayer")>
        Public ExportDwfBlockLayer As String = ""
        <Newtonsoft.Json.JsonProperty("DwfExport_CtbFileName")>
        Public ExportDwfCtb As String = ""

        <Newtonsoft.Json.JsonProperty("XML_EXPORT")>
        Public ExportXmlEnable As Boolean? = False
        <Newtonsoft.Json.JsonProperty("XML_LAYER")>
        Public ExportXmlLayer As String = ""
        <Newtonsoft.Json.JsonProperty("XML_LAYER_COLOR")>
        Public ExportXmlLayerColor As String = "0;0;0"
        <Newtonsoft.Json.JsonProperty("XML_LAYER_ALPHA")>
        Public ExportXmlLayerAlpha As Integer? = 0
        <Newtonsoft.Json.JsonProperty("XML_LAYER_Draworder")>
        Public ExportXmlDrawOrder As Integer? = 0
        <Newtonsoft.Json.JsonProperty("XML_LAYER_SHOW")>
        Public ExportXmlShow As Boolean = False
        <Newtonsoft.Json.JsonProperty("XML_LAYER_OUTLINEBOLD")>
        Public ExportXmlOutlineBold As Boolean = False
        <Newtonsoft.Json.JsonProperty("XML_SymbolPath")>
        Public ExportXmlSymbPath As String = ""
        <Newtonsoft.Json.JsonProperty("XML_StdSymb")>
        Public ExportXmlSymbName As String = ""
        <Newtonsoft.Json.JsonProperty("XML_SymbFakt")>
        Public ExportXmlSymbScale As Double? = 1.0
        <Newtonsoft.Json.JsonProperty("XML_SymbTransparentColor")>
        Public ExportXmlSymbTranspColor As String = ""
        <Newtonsoft.Json.JsonProperty("XML_SymbAlign")>
        Public ExportXmlSymbAlignment As Integer? = 0

        <Newtonsoft.Json.JsonProperty("CheckDoubleID")>
        Public CheckDoubleID As Integer? = 0
        <Newtonsoft.Json.JsonProperty("CheckGeometryType")>
        Public CheckGeometryType As Boolean = False
        <Newtonsoft.Json.JsonProperty("INCLUDE_LAYOUT")>
        Public include_Layout As Boolean = False
        <System.ComponentModel.DisplayName("ID")>
        <Newtonsoft.Json.JsonProperty("ID")>
        Public Property CfgID As Integer = -1
        <Newtonsoft.Json.JsonProperty("IFC_EXPORT")>
        Public ExportIFCEnable As Boolean = False


        ''' <summary>
        ''' Normalization for items filled from JSON. It derives GewerkType from the is_* flags with
        ''' the same ranking as the DataRow path. It also turns Nothing ID attribute names into
        ''' empty strings, since pIDVar and pIDVar_HID are later upper-cased by
        ''' getTranslatedAttValue. With no flag set, GewerkType stays -1; getDataTableName maps that
        ''' to an empty name and the select filter rejects it.
        ''' </summary>
        Public Sub init()
            If GewerkTypeIsRoom OrElse GewerkTypeIsArea Then
                GewerkType = 3
            ElseIf GewerkTypeIsLine Then
                GewerkType = 2
            ElseIf GewerkTypeIsPoint Then
                GewerkType = 1
            End If
            If ImportIDVar_HID Is Nothing Then ImportIDVar_HID = ""
            If ImportIDVar Is Nothing Then ImportIDVar = ""
        End Sub
        ''' <summary>
        ''' Builds an item from a DataRow. Columns read outside the inner Try blocks are mandatory:
        ''' a missing column or an unconvertible DBNull throws, is logged as Verbose and returns
        ''' Nothing. IFC_EXPORT, OBJECT_IDVAR_HID, INCLUDE_LAYOUT and CheckGeometryType are
        ''' optional. The item is returned only when GewerkID is zero or more, GEWERK_UNTERGRUPPE is
        ''' not blank and a geometry flag is set.
        ''' </summary>
        Public Shared Function init(ByRef Row As DataRow) As ELDATIAGewerkItem
            Dim RetVal As ELDATIAGewerkItem = Nothing
            Dim I As New ELDATIAGewerkItem
            Try
                I.GewerkRow = Row

                I.GewerkID = Row.Item("GEWERK_ID")
                I.CfgID = Row.Item("ID")
                I.GewerkObergruppe = Row("GEWERK_OBERGRUPPE").ToString.Trim
                I.GewerkUntergruppe = Row("GEWERK_UNTERGRUPPE").ToString.Trim
                I.ELDATIAResultLayerName = Row("TO_LAYER").ToString
                I.SDFResultName = Row("TO_SDF").ToString

                ' The flags arrive as Object and are converted to Boolean by late binding, so a
                ' DBNull flag throws and rejects the row. Unlike the JSON path, only
                ' GewerkTypeIsRoom is set here; the point, line and area flag fields keep False.
                ' Example: IS_ROOM False, IS_AREA False, IS_LINE True and IS_POINT True give type
                ' 2, because line is tested before point.
                If Row.Item("IS_ROOM") OrElse Row.Item("IS_AREA") Then
                    I.GewerkType = 3
                    If Row.Item("IS_ROOM") Then I.GewerkTypeIsRoom = True
                ElseIf Row.Item("IS_LINE") Then
                    I.GewerkType = 2
                ElseIf Row.Item("IS_POINT") Then
                    I.GewerkType = 1
                End If

                I.ImportGeomLayerNames = Row("OBJECTLAYER").ToString
                I.ImportGeomObjectName = Row("OBJECTTYP").ToString
                I.ImportLabelLayerNames = Row("OBJECT_IDLAYER").ToString
                I.ImportLabelObjectName = Row("OBJECT_IDTYP").ToString
                I.ImportIDVar = Row("OBJECT_IDVAR").ToString

                I.ExportDwfEnabled = CType(Row.Item("DwfExport_Enable"), Boolean)
                I.ExportDwfBlockName = Row.Item("DwfExport_BlockName").ToString
                I.ExportDwfBlockLayer = Row.Item("DwfExport_BlockLayer").ToString
                I.ExportDwfCtb = Row.Item("DwfExport_CtbFileName").ToString

                ' CBool throws on DBNull, so XML_EXPORT must hold a value for the row to be
                ' accepted.
                I.ExportXmlEnable = CBool(Row.Item("XML_EXPORT"))

                Try
                    ' Optional column: a missing or unconvertible IFC_EXPORT leaves
                    ' ExportIFCEnable False without any message.
                    I.ExportIFCEnable = Row.Item("IFC_EXPORT")
                Catch ex As Exception

                End Try

                I.ExportXmlLayer = Row.Item("XML_LAYER").ToString
                I.ExportXmlLayerColor = Row.Item("XML_LAYER_COLOR").ToString
                ' Val reads the leading numeric part of the text and gives 0 for an empty string,
                ' which is what ToString produces for DBNull. These columns therefore tolerate
                ' nulls, and '12px' becomes 12.
                I.ExportXmlLayerAlpha = CInt(Val(Row.Item("XML_LAYER_ALPHA").ToString))
                I.ExportXmlDrawOrder = CInt(Val(Row.Item("XML_LAYER_Draworder").ToString))
                ' Implicit Boolean conversion. Unlike the Val-based numeric columns, a DBNull here
                ' throws and rejects the row.
                I.ExportXmlShow = Row.Item("XML_LAYER_SHOW")
                I.ExportXmlOutlineBold = Row.Item("XML_LAYER_OUTLINEBOLD")
                I.ExportXmlSymbPath = Row.Item("XML_SymbolPath").ToString
                I.ExportXmlSymbName = Row.Item("XML_StdSymb").ToString
                ' Val only understands '.' as a decimal separator, so commas are swapped first.
                ' '1,5' becomes 1.5, whereas Val on '1,5' alone would return 1. An empty value
                ' gives 0, not the 1.0 field default.
                I.ExportXmlSymbScale = Val(Row.Item("XML_SymbFakt").ToString.Replace(",", "."))
                I.ExportXmlSymbTranspColor = Row.Item("XML_SymbTransparentColor").ToString
                I.ExportXmlSymbAlignment = CInt(Val(Row.Item("XML_SymbAlign").ToString))

                ' CInt on the text form: an empty or DBNull value becomes '' and throws, rejecting
                ' the row. CheckDoubleID must therefore be filled even though the Val-based
                ' numeric columns accept nulls.
                I.CheckDoubleID = CInt(Row.Item("CheckDoubleID").ToString)
                Try
                    ' Optional column. When it is missing, ImportIDVar_HID keeps '' and only an
                    ' Information message is logged.
                    I.ImportIDVar_HID = Row.Item("OBJECT_IDVAR_HID").ToString
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Feld OBJECT_IDVAR_HID in Tabelle T_UEBERNAHME_DEFINITION nicht vorhanden", "TORTERIO.ELDATIA.ELDATIAConfigDb.ELDATIAGewerkItem.Init", ex, TORTERIOMessaging.MsgTypes.Information, False, Nothing)
                End Try
                Try
                    ' DBNull counts as False. A missing column throws inside this Try and is
                    ' logged as Information, so the row is still accepted.
                    If IsDBNull(Row.Item("INCLUDE_LAYOUT")) Then
                        I.include_Layout = False
                    Else
                        I.include_Layout = Row.Item("INCLUDE_LAYOUT")
                    End If
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Feld INCLUDE_LAYOUT in Tabelle T_UEBERNAHME_DEFINITION nicht vorhanden", "TORTERIO.ELDATIA.ELDATIAConfigDb.ELDATIAGewerkItem.Init", ex, TORTERIOMessaging.MsgTypes.Information, False, Nothing)
                End Try
                Try
                    If IsDBNull(Row.Item("CheckGeometryType")) Then
                        I.CheckGeometryType = False
                    Else
                        I.CheckGeometryType = Row.Item("CheckGeometryType")
                    End If
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Feld CheckGeometryType in Tabelle T_UEBERNAHME_DEFINITION nicht vorhanden", "TORTERIO.ELDATIA.ELDATIAConfigDb.ELDATIAGewerkItem.Init", ex, TORTERIOMessaging.MsgTypes.Information, False, Nothing)
                End Try
                ' Unlike configuration items, ID 0 is accepted here. Example: GEWERK_ID 0,
                ' Untergruppe 'X' and IS_POINT True are accepted, while a row with no geometry
                ' flag keeps GewerkType -1 and is dropped.
                If I.GewerkID >= 0 AndAlso I.GewerkUntergruppe.Length > 0 AndAlso
                    I.GewerkType > 0 Then RetVal = I

            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Auswerten der Datenzeile für GewerkItem", "TORTERIO.ELDATIA.ELDATIAConfigDb.ELDATIAGewerkItem.Init", ex, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
            End Try
            Return RetVal
        End Function
        ''' <summary>
        ''' Maps GewerkType 1, 2 or 3 to the first, second or third entry of ELDATIADataTableNames,
        ''' with %SCHEMA% still in the name. Any other type, including the initial -1, gives an
        ''' empty string.
        ''' </summary>
        Public Function getDataTableName() As String
            Dim RetStr As String = ""
            If GewerkType = 1 Then
                RetStr = ELDATIADataTableNames(0)
            ElseIf GewerkType = 2 Then
                RetStr = ELDATIADataTableNames(1)
            ElseIf GewerkType = 3 Then
                RetStr = ELDATIADataTableNames(2)
            End If
            Return RetStr
        End Function

        Public Function getErrHypLnkStr() As String
            Return GewerkObergruppe & "/" & GewerkUntergruppe
        End Function
        ''' <summary>
        ''' Takes the part of ExportXmlLayer, split at ';', that TORTERIO_StringPart selects for
        ''' index -1. On request the GewerkID digits are appended with no separator, so a part 'Net'
        ''' and GewerkID 12 give 'Net12'.
        ''' </summary>
        Public Function getXMLLayerKey(IncludeGewerkID As Boolean) As String
            Dim RetStr As String = TORTERIOString.TORTERIO_StringPart(ExportXmlLayer, -1, ";")
            If IncludeGewerkID Then
                RetStr &= GewerkID.ToString
            End If
            Return RetStr
        End Function
        ''' <summary>
        ''' Linear search returning the first item whose GewerkID matches. It returns Nothing when
        ''' the list is Nothing or holds no match. After the first match the loop exits, so repeated
        ''' IDs further down are not seen.
        ''' </summary>
        Public Shared Function getGewerkItem(ByRef GewerkItemsAll As List(Of ELDATIAGewerkItem), _
                                             GewerkID As Integer) As ELDATIAGewerkItem
            Dim RetVal As ELDATIAGewerkItem = Nothing
            If Not GewerkItemsAll Is Nothing Then
                For Each CI As ELDATIAGewerkItem In GewerkItemsAll
                    If CI.GewerkID = GewerkID Then
                        RetVal = CI
                        Exit For
                    End If
                Next
            End If
            Return RetVal
        End Function
    End Class

    ''' <summary>
    ''' Klasse zur Aufnahme der Zeile aus der Tabelle T_ADDFUNC
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ELDATIAAddFuncItem
        ''' <summary>
        ''' Source DataRow, set by Init; items built any other way leave it Nothing.
        ''' </summary>
        Public AddFuncRow As DataRow = Nothing
        Public ConfigID As Integer = -1
        Public FuncID As Integer = -1
        Public FuncBez As String = ""
        Public FuncDesc As String = ""
        Public FuncInternal As String = ""
        ''' <summary>
        ''' Init sets this to 0 when ADDFUNC_BASISGEWERK is empty; GewerkDestID has no such
        ''' fallback.
        ''' </summary>
        Public GewerkBaseID As Integer = -1
        Public GewerkDestID As Integer = -1
        Public FuncReplaceAtt As String = ""
        Public Destinationlayer As String = ""
        Public Destinationblock As String = ""

        ''' <summary>
        ''' Shared by all instances. AddFuncItems is the list GetAddFuncItemByID searches, and
        ''' SelectedItem is a single shared selection. Both stay Nothing until some caller assigns
        ''' them.
        ''' </summary>
        Public Shared SelectedItem As ELDATIAAddFuncItem = Nothing
        Public Shared Property AddFuncItems As List(Of ELDATIAAddFuncItem)

        ''' <summary>
        ''' Linear search by FuncID, which holds the row's ID column, not Config_ID. It returns
        ''' Nothing for a Nothing or empty list or when no item matches; if IDs repeat, the first
        ''' match wins.
        ''' </summary>
        Public Shared Function GetAddFuncItemByID(ID As Integer) As ELDATIAAddFuncItem
            Try
                Dim RetVal As ELDATIAAddFuncItem = Nothing
                If Not AddFuncItems Is Nothing AndAlso AddFuncItems.Count > 0 Then
                    For Each AFI As ELDATIAAddFuncItem In AddFuncItems
                        If AFI.FuncID = ID Then
                            RetVal = AFI
                            Exit For
                        End If
                    Next
                End If
                Return RetVal
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Builds an item from a T_ADDFUNC row. Config_ID, ID and ADDFUNC_ZIELGEWERK must convert
        ''' to integers; otherwise the exception is logged as Verbose and Nothing is returned. The
        ''' destination layer and block columns are optional. The item is returned only when the
        ''' target Gewerk ID is zero or more and ADDFUNC_FUNCNAME is not blank.
        ''' </summary>
        Public Shared Function Init(ByRef Row As DataRow) As ELDATIAAddFuncItem
            Dim RetVal As ELDATIAAddFuncItem = Nothing
            Dim I As New ELDATIAAddFuncItem
            Try
                I.AddFuncRow = Row

                I.ConfigID = Row.Item("Config_ID")
                I.FuncID = Row.Item("ID")
                I.FuncBez = Row.Item("ADDFUNC_BEZEICHNUNG").ToString.Trim
                I.FuncInternal = Row.Item("ADDFUNC_FUNCNAME").ToString.Trim
                I.FuncDesc = Row.Item("ADDFUNC_DESCRIPTION").ToString.Trim
                Dim tempBaseID As String = Row.Item("ADDFUNC_BASISGEWERK").ToString.Trim
                ' An empty base Gewerk becomes 0, and ' 7 ' is trimmed to give 7. Non-numeric text
                ' such as 'x' makes CInt throw and rejects the row.
                I.GewerkBaseID = If(tempBaseID = String.Empty, 0, CInt(tempBaseID))
                ' The target Gewerk has no fallback for an empty value: an empty value throws in
                ' CInt and the row is dropped.
                I.GewerkDestID = CInt(Row.Item("ADDFUNC_ZIELGEWERK").ToString.Trim)
                I.FuncReplaceAtt = Row.Item("ADDFUNC_REPLACEATTRIBUTE").ToString.Trim
                ' Both destination columns share one Try. If the layer column is missing, the
                ' block column is not read either and both stay ''.
                Try
                    I.Destinationlayer = Row.Item("ADDFUNC_DESTINATIONLAYER").ToString.Trim
                    I.Destinationblock = Row.Item("ADDFUNC_DESTINATIONBLOCK").ToString.Trim
                    ' One leading backslash is dropped, so '\Blocks\Lamp' becomes 'Blocks\Lamp'; a
                    ' second leading backslash would remain.
                    If I.Destinationblock.StartsWith("\") Then
                        I.Destinationblock = I.Destinationblock.Substring(1)
                    End If
                Catch ex As Exception

                End Try

                If I.GewerkDestID >= 0 AndAlso I.FuncInternal.Length > 0 Then RetVal = I
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Auswerten der Datenzeile für ELDATIAAddFunctionItem", "TORTERIO.ELDATIA.ELDATIAConfigDb.ELDATIAAddFuncItem.Init", ex, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
            End Try
            Return RetVal
        End Function
        ''' <summary>
        ''' Combo text: FuncBez 'Copy', FuncDesc 'Copies labels' and FuncID 3 give 'Copy      ....
        ''' Copies labels(3)'. With an empty description only FuncBez is shown and the ID is left
        ''' out.
        ''' </summary>
        Public Function getComboTextStr() As String
            If FuncDesc.Length > 0 Then
                Return FuncBez & "      ....  " & FuncDesc & "(" & FuncID & ")"
            Else
                Return FuncBez
            End If
        End Function
        Public Overrides Function ToString() As String
            Return getComboTextStr()
        End Function

    End Class

    ''' <summary>
    ''' Class represents a dataset of the table T_CHECKATTRIBUTEVALUES
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ELDATIACheckAttValueItem
        ''' <summary>
        ''' Block, layer and tag are upper-cased in Init and used as Like patterns by
        ''' searchMatchingItems. Wildcards such as '*' and '?' in the configuration therefore act as
        ''' patterns against the upper-cased drawing names.
        ''' </summary>
        Public BlName As String = ""
        Public BlLayerName As String = ""
        Public BlAttTagString As String = ""
        Public BlAttEmtyAllowed As Boolean = False
        Public BlAttValueSyntax As String = ""
        Public BlAttValueIgnoreCase As Boolean = False

        ''' <summary>
        ''' Hands the syntax check to compareString, together with the configured syntax, case and
        ''' empty-value rules. RetErrStr is cleared first so it only carries this call's message.
        ''' Messages starting with the German or English unknown-error prefix are also logged as
        ''' Verbose.
        ''' </summary>
        Public Function isMatching(AttValue As String, ByRef RetErrStr As String) As Boolean
            Dim RetVal As Boolean = False
            RetErrStr = ""
            RetVal = TORTERIOString.TORTERIOSyntax.compareString(AttValue, BlAttValueSyntax, BlAttValueIgnoreCase, BlAttEmtyAllowed, 1, RetErrStr, "")
            If RetErrStr Like "Unbekannter Fehler *" OrElse
                             RetErrStr Like "Unknown Error *" Then TORTERIOMessaging.MessageAdd(RetErrStr, "TORTERIO.ELDATIA.WelroNor.ELDATIACheckAttValueItem.isMatching", Nothing, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
            Return RetVal
        End Function

        ''' <summary>
        ''' Returns Nothing for a Nothing row, for an empty block name or tag (logged), or when a
        ''' column is missing or a Boolean column holds DBNull (logged with the exception). An empty
        ''' layer name is accepted, but as a Like pattern it only matches an empty layer name.
        ''' </summary>
        Public Shared Function Init(ByRef Row As DataRow) As ELDATIACheckAttValueItem
            Dim RetVal As ELDATIACheckAttValueItem = Nothing
            If Not Row Is Nothing Then
                Dim I As New ELDATIACheckAttValueItem
                Try
                    I.BlName = Row.Item("T_CHKBlockName").ToString.ToUpper
                    I.BlLayerName = Row.Item("T_CHKBlockLayerName").ToString.ToUpper
                    I.BlAttTagString = Row.Item("T_CHKAttTagString").ToString.ToUpper
                    I.BlAttEmtyAllowed = Row.Item("T_CHKAttValueEmptyAllowed")
                    I.BlAttValueSyntax = Row.Item("T_CHKAttValueSyntax").ToString
                    I.BlAttValueIgnoreCase = Row.Item("T_CHKAttValueIgnoreCase")
                    If I.BlName.Length > 0 AndAlso I.BlAttTagString.Length > 0 Then
                        RetVal = I
                    Else
                        TORTERIOMessaging.MessageAdd("Fehler bei Auswerten der Datenzeile für ELDATIACheckAttValueItem", "TORTERIO.ELDATIA.ELDATIAConfigDb.ELDATIACheckAttValueItem.Init", Nothing, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
                    End If
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Fehler bei Auswerten der Datenzeile für ELDATIACheckAttValueItem", "TORTERIO.ELDATIA.ELDATIAConfigDb.ELDATIACheckAttValueItem.Init", ex, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
                End Try
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Collects every item whose block, layer and tag patterns match the upper-cased arguments;
        ''' with both sides in upper case, the Like match does not depend on case. It returns
        ''' Nothing, not an empty list, when nothing matches or the item list is empty. Example: an
        ''' item with BlName 'LEU*', BlLayerName '*' and tag 'ID' matches block 'Leu_01' on any
        ''' layer with tag 'id'.
        ''' </summary>
        Public Shared Function searchMatchingItems(ByRef CheckItemsAll As List(Of ELDATIACheckAttValueItem), _
                                                   BlockName As String, _
                                                   LayerName As String, _
                                                   AttTagString As String) As List(Of ELDATIACheckAttValueItem)
            Dim RetVal As List(Of ELDATIACheckAttValueItem) = Nothing
            If Not CheckItemsAll Is Nothing AndAlso CheckItemsAll.Count > 0 Then
                For Each AVI As ELDATIACheckAttValueItem In CheckItemsAll
                    If BlockName.ToUpper Like AVI.BlName AndAlso _
                        LayerName.ToUpper Like AVI.BlLayerName AndAlso _
                        AttTagString.ToUpper Like AVI.BlAttTagString Then
                        If RetVal Is Nothing Then RetVal = New List(Of ELDATIACheckAttValueItem)
                        RetVal.Add(AVI)
                    End If
                Next
            End If
            Return RetVal
        End Function
    End Class

#End Region

#Region " Classes to define the ELDATIA-Datafields 'pOrigEntID', 'pEldatiaEntID', 'pGewerkID', 'pEldatiaValue', 'acadErrString' and 'Pnts' "

    ''' <summary>
    ''' Orders results by their Area field, ascending. Results whose Area was never computed keep 0
    ''' and sort before any positive area.
    ''' </summary>
    Public Class EldatiaObjectSizeComparer
        Implements IComparer(Of ELDATIAResultObj)
        Public Function Compare(ByVal x As ELDATIAResultObj, ByVal y As ELDATIAResultObj) As Integer _
               Implements IComparer(Of ELDATIAResultObj).Compare
            If x.Area > y.Area Then
                Return 1
            ElseIf x.Area < y.Area Then
                Return -1
            Else
                ' Both are equal.
                Return 0
            End If
        End Function
    End Class
    Partial Public MustInherit Class ELDATIAResultObj
        ''' <summary>
        ''' Base of all import results. pEldatiaEntID is the generated result entity and pOrigEntID the
        ''' source entity it was built from. Pnts, Area and pExtents are in XRef-transformed
        ''' coordinates, while the stored entities stay untransformed.
        ''' </summary>
        Public Area As Double = 0
        Public pEldatiaEntID As ObjectId
        ''' <summary>
        ''' Set to True by either XRef property setter. The constructor leaves it False whatever
        ''' matrix is passed.
        ''' </summary>
        Public pIsFromXRef As Boolean
        Private pXRefHandle As String
        Private pXRefDwgName As String
        ''' <summary>
        ''' Transform from stored coordinates into XRef coordinates. It is read through XRefMatrix,
        ''' which replaces an unset value with identity.
        ''' </summary>
        Private pXRefMat As Matrix3d
        Public pOrigEntID As ObjectId
        ''' <summary>
        ''' True when the source entity's owner was the model space record passed at creation.
        ''' getNode appends a note for other owners.
        ''' </summary>
        Public pOrigEntInModelSpace As Boolean = True
        Public pIDResultValue As String = ""
        Public pIDResultValue_HID As String = ""
        ''' <summary>
        ''' Cache for getDoubleIDs. Nothing means not yet computed; an empty list means computed and
        ''' no duplicates found.
        ''' </summary>
        Public pIDDoubles As List(Of ELDATIAResultObj) = Nothing
        Public pGewerkID As Integer = -1
        Public pConfigID As Integer = -1
        ''' <summary>
        ''' Starts as the default structure with both corners at the origin, and getExtents treats a
        ''' minimum at 0,0 as not yet computed. SegPnts fills it in XRef coordinates.
        ''' </summary>
        Public pExtents As Extents3d = Nothing
        ''' <summary>
        ''' Records whether pExtents included text extents; getExtents recomputes when the caller
        ''' asks for the other mode.
        ''' </summary>
        Public pExtentsCalculatedWithText As Boolean = False
        Public pAttributes As List(Of ELDATIAResultAttItem) = Nothing
        ''' <summary>
        ''' Set once getAttributes has run, even if that run found nothing or failed, so the
        ''' attribute lookup happens at most once per object.
        ''' </summary>
        Private pAttributesEvaluated As Boolean = False
        Public pAcadDocName As String = ""
        ''' <summary>
        ''' Accumulated error text, one CRLF-terminated line per addErrString call. hasErrors
        ''' reports True whenever it is not empty.
        ''' </summary>
        Public pErrString As String = ""
        Public Layouts As SortedList(Of String, TORTERIOLayoutBewert)
        ''' <summary>
        ''' Setting the drawing name, or the handle below, marks the result as coming from an XRef,
        ''' even when the value is empty.
        ''' </summary>
        Public Property XRefDwgName As String
            Get
                Return pXRefDwgName
            End Get
            Set(value As String)
                pXRefDwgName = value
                pIsFromXRef = True
            End Set
        End Property
        Public Property XRefHandle As String
            Get
                Return pXRefHandle
            End Get
            Set(value As String)
                pXRefHandle = value
                pIsFromXRef = True
            End Set
        End Property
        ''' <summary>
        ''' Exact type comparison: ELDATIAResultLabel derives from ELDATIAResultPoint but reports its full
        ''' type name. Duplicate checks therefore never pair labels with points.
        ''' </summary>
        Public ReadOnly Property Type As String
            Get
                Dim RetStr As String = Me.GetType.ToString
                If RetStr = GetType(ELDATIAResultPoint).ToString Then
                    Return "POINT"
                ElseIf RetStr = GetType(ELDATIAResultLine).ToString Then
                    Return "LINE"
                ElseIf RetStr = GetType(ELDATIAResultArea).ToString Then
                    Return "AREA"
                Else
                    ' Any other subclass, including ELDATIAResultErrorObj, yields its full type
                    ' name.
                    Return Me.GetType.ToString
                End If
            End Get
        End Property
        ''' <summary>
        ''' used to store generated, filtered geometry (ToFilter: Warnings, drapsel, ...)
        ''' </summary>
        ''' <remarks>this geometry is also stored as PolyLinie (associated to pEldatiaEntID) in the database</remarks>
        Public Pnts As Point3dCollection = Nothing
        ''' <summary>
        ''' Whether the result's ID value is usable. Areas need text that is not blank, and points
        ''' need text that is not empty (blanks count). Labels also need a linked area whose ID is
        ''' usable, lines are always accepted, and error objects never are. getDoubleIDs only
        ''' compares objects that pass.
        ''' </summary>
        Public MustOverride Function IDisOK() As Boolean

        ''' <summary>
        ''' Constructor für ELDATIA-Base classes (Area, Point, Line)
        ''' </summary>
        ''' <param name="EldatiaEntID">ObjectId des erzeugten ELDATIA-Objektes</param>
        ''' <param name="OrigEntID">ObjectId des zugeordneten ÜbernahmeObjektes</param>
        ''' <param name="GewerkID">ID des Gewerkes (kein Index, GEWERKE[GewerkID])</param>
        ''' <param name="ConfigID">ID der Konfiguration</param>
        ''' <param name="AcadDocName">Name des jeweiligen Autocad Dokumentes</param>
        ''' <remarks></remarks>
        Sub New(EldatiaEntID As ObjectId, _
                OrigEntID As ObjectId, _
                GewerkID As Integer, _
                ConfigID As Integer, _
                AcadDocName As String, _
                isOnModelSpace As Boolean, _
                XRefMatrix As Matrix3d)
            pEldatiaEntID = EldatiaEntID
            pOrigEntID = OrigEntID
            pOrigEntInModelSpace = isOnModelSpace
            pGewerkID = GewerkID
            pConfigID = ConfigID
            pAcadDocName = AcadDocName
            pErrString = ""
            ' The matrix is stored as passed. An unset matrix becomes identity on first read
            ' through XRefMatrix.
            pXRefMat = XRefMatrix
        End Sub

        ''' <summary>
        ''' Samples the generated curve in XRef coordinates and stores the points, area and extents
        ''' that the point-in-area tests use. The entity is opened for write because TransformBy
        ''' changes it; the inverse transform afterwards returns the stored geometry to its position
        ''' inside the same transaction. The helper receives segdist divided by 100 (segdist 50
        ''' gives 0.5) and a fixed 0.0001.
        ''' </summary>
        Public Sub SegPnts(ta As Transaction, segdist As Double)
            Dim Crv As Curve = CType(ta.GetObject(pEldatiaEntID, OpenMode.ForWrite), Curve)
            Crv.TransformBy(XRefMatrix)
            Pnts = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(Crv, segdist / 100, 0.0001)
            Area = Crv.Area
            pExtents = Crv.GeometricExtents

            Crv.TransformBy(XRefMatrix.Inverse)
        End Sub

        Public ReadOnly Property IDValue As String
            Get
                Return pIDResultValue
            End Get
        End Property
        Public ReadOnly Property IDValue_HID As String
            Get
                Return pIDResultValue_HID
            End Get
        End Property
        ''' <summary>
        ''' Hex form of the generated entity's handle with an '&amp;h' prefix; for example handle
        ''' 500 gives '&amp;h1F4'. A null or invalid id gives '&lt;invalid&gt;'.
        ''' </summary>
        Public ReadOnly Property AcadHandle As String
            Get
                If pEldatiaEntID.IsValid Then
                    Return "&h" & Hex(pEldatiaEntID.Handle.Value)
                Else
                    Return "<invalid>"
                End If
            End Get
        End Property
        Public ReadOnly Property GewerkID As Integer
            Get
                Return pGewerkID
            End Get
        End Property
        Public ReadOnly Property ConfigID As Integer
            Get
                Return pConfigID
            End Get
        End Property
        ''' <summary>
        ''' Replaces an unset matrix (the structure's default value) with identity on first read and
        ''' keeps it. Results created without XRef context are therefore transformed by identity.
        ''' </summary>
        Public ReadOnly Property XRefMatrix As Matrix3d
            Get
                If pXRefMat = Nothing Then
                    pXRefMat = Matrix3d.Identity
                End If
                Return pXRefMat
            End Get
        End Property
        Public ReadOnly Property Attributes As List(Of ELDATIAResultAttItem)
            Get
                Return pAttributes
            End Get
        End Property
        Public ReadOnly Property Metadata As String
            Get
                Return ""
            End Get
        End Property
        ''' <summary>
        ''' Reflects only the cache left by the last getDoubleIDs call; it is False before that
        ''' method has run.
        ''' </summary>
        Public ReadOnly Property IDisDoubled As Boolean
            Get
                Return (Not pIDDoubles Is Nothing AndAlso pIDDoubles.Count > 0)
            End Get
        End Property
        ''' <summary>
        ''' Returns the source entity's colour as an ARGB integer, using the layer colour when the
        ''' entity colour is ByLayer. Pure white (255, 255, 255) is returned as black.
        ''' </summary>
        Public Function GetColor(ta As Transaction, doc As Bricscad.ApplicationServices.Document) As Integer
            Try
                Dim AcadEnt As Entity
                Dim BackColor As Color
                AcadEnt = CType(ta.GetObject(pOrigEntID, OpenMode.ForRead), Entity)
                Dim AcadLayer As LayerTableRecord = CType(ta.GetObject(AcadEnt.LayerId, OpenMode.ForRead), LayerTableRecord)
                If AcadEnt.Color.IsByLayer Then
                    BackColor = AcadLayer.Color
                Else
                    BackColor = AcadEnt.Color
                End If
                If BackColor.Red = 255 AndAlso BackColor.Green = 255 AndAlso BackColor.Blue = 255 Then
                    BackColor = Color.FromRgb(0, 0, 0)
                End If
                Return BackColor.ColorValue.ToArgb

            Catch ex As Exception
            End Try
        End Function
        ''' <summary>
        ''' Finds other results with the same ID value, the same Type string and the same Gewerk.
        ''' Any result whose source handle equals this one's is skipped, which excludes this object
        ''' itself and sibling results built from the same source entity. Only objects passing
        ''' IDisOK are compared; this object's own IDisOK is not checked. Example: two points in
        ''' Gewerk 5 with IDs 'a12' and 'A12' from different sources match only when
        ''' compareUpperCase is True.
        ''' </summary>
        Public Function getDoubleIDs(ByRef EldatiaObjs As List(Of ELDATIAResultObj), _
                                     ReInit As Boolean, _
                                     compareUpperCase As Boolean) As List(Of ELDATIAResultObj)
            Dim RetVal As List(Of ELDATIAResultObj) = Nothing
            ' ReInit drops the cached list. Without it, the first computed list is returned
            ' unchanged even if EldatiaObjs has changed since.
            If ReInit AndAlso Not pIDDoubles Is Nothing Then
                pIDDoubles.Clear()
                pIDDoubles = Nothing
            End If
            If pIDDoubles Is Nothing Then
                pIDDoubles = New List(Of ELDATIAResultObj)
                Dim SourceVal As String = pIDResultValue
                Dim TestVal As String
                If compareUpperCase Then SourceVal = SourceVal.ToUpper
                For Each ROI As ELDATIAResultObj In EldatiaObjs
                    If ROI.IDisOK Then
                        TestVal = ROI.pIDResultValue
                        If compareUpperCase Then TestVal = TestVal.ToUpper
                        If SourceVal = TestVal AndAlso _
                            ROI.Type = Me.Type AndAlso _
                           ROI.GewerkID = Me.pGewerkID Then
                            If Not Me.pOrigEntID.Handle.Value = ROI.pOrigEntID.Handle.Value Then
                                'gleiche ID innerhalb der gleichen Klasse und des selben Gewerkes
                                pIDDoubles.Add(ROI)
                            End If
                        End If
                    End If
                Next
            End If
            Return pIDDoubles
        End Function
        ''' <summary>
        ''' Builds result objects for one source entity according to SelFilter.pGeomType (1 point, 2
        ''' line, 3 area). Always returns a list. It is empty when the parameters are rejected or an
        ''' exception occurs, and holds one ELDATIAResultErrorObj when no geometry could be built.
        ''' </summary>
        Public Shared Function createEldatiaObj(ByRef TrAct As Transaction, _
                                            ByRef ModSp As BlockTableRecord, _
                                            ByRef Ent As Entity, _
                                            ByRef SelFilter As ELDATIASelectFilter, _
                                            DestLayerID As ObjectId, _
                                            GewerkID As Integer, _
                                            ConfigID As Integer, _
                                            SegDist As Double, _
                                            Tolerance As Double, _
                                            AcadDocName As String, _
                                            ByRef AttTransColl As Collection, _
                                            XRefMatrix As Matrix3d) As List(Of ELDATIAResultObj)
            Dim RetObjs As New List(Of ELDATIAResultObj)
            ' Rejects a missing transaction or entity, a geometry type that is not positive, and
            ' an invalid destination layer. In those cases only a message is logged and the empty
            ' list is returned.
            If Not TrAct Is Nothing AndAlso _
               Not Ent Is Nothing AndAlso _
               SelFilter.pGeomType > 0 AndAlso _
               DestLayerID.IsValid Then
                Dim errDesc As String = ""
                Try
                    ' Each branch replaces this empty collection. The point, line and area
                    ' builders shown here each return a collection, which is empty when nothing
                    ' could be built; the area builder then also sets errDesc.
                    Dim TempColl As New DBObjectCollection
                    If SelFilter.pGeomType = 1 Then
                        TempColl = createEldatiaObj_FromPointType(Ent, SelFilter)
                    ElseIf SelFilter.pGeomType = 2 Then
                        TempColl = createEldatiaObj_FromLineType(Ent, SelFilter)
                    ElseIf SelFilter.pGeomType = 3 Then
                        ' At this point only area outlines are transformed, by the inverse XRef
                        ' matrix. Point and line results keep the coordinates their builders
                        ' produced.
                        TempColl = createEldatiaObj_FromAreaType(TrAct, Ent, SegDist, Tolerance, errDesc, SelFilter, XRefMatrix)
                        For Each DBEntity As Entity In TempColl
                            DBEntity.TransformBy(XRefMatrix.Inverse)
                        Next
                    Else
                        TORTERIOMessaging.MessageAdd("Undefinierter Objekttyp '" & SelFilter.pGeomType.ToString & "'", "TORTERIO.ELDATIA.ELDATIAGeomLib.ELDATIAResultObj.createEldatiaObj", Nothing, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
                    End If

                    '==> Objekte erzeugen
                    If Not TempColl Is Nothing AndAlso _
                       TempColl.Count > 0 Then
                        Dim Objs As List(Of ELDATIAResultObj)
                        ' Adds the new entities to the drawing and wraps them in result objects.
                        ' One source entity can yield several results, for example when a line
                        ' source is exploded into several polylines.
                        Objs = createEldatiaObj_setEntProperties(TrAct, TempColl, Ent, ModSp, SelFilter, DestLayerID, GewerkID, ConfigID, AcadDocName, AttTransColl, SegDist, XRefMatrix)
                        If Not Objs Is Nothing AndAlso Objs.Count > 0 Then
                            RetObjs.AddRange(Objs)
                        End If
                    Else '==> Kein Objekt erstellt, Fehler protokollieren
                        ' No geometry was built: an error result records the source with whatever
                        ' errDesc the builder left, which is empty for point and line sources. The
                        ' owner check compares ObjectId strings to decide whether the source lies
                        ' in model space.
                        Dim ErrObj As New ELDATIAResultErrorObj(Ent.ObjectId, GewerkID, ConfigID, AcadDocName, Ent.OwnerId.ToString = ModSp.ObjectId.ToString, XRefMatrix)
                        ErrObj.pErrString = errDesc
                        RetObjs.Add(ErrObj)
                    End If

                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Unbekannter Fehler bei ELDATIAObjektErstellung aus Originalgeometrie (unzulässige Parameter)", "TORTERIO.ELDATIA.ELDATIAGeomLib.ELDATIAResultObj.createEldatiaObj", ex, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
                End Try
            Else
                TORTERIOMessaging.MessageAdd("Fehler bei ELDATIAObjektErstellung aus Originalgeometrie (unzulässige Parameter)", "TORTERIO.ELDATIA.ELDATIAGeomLib.ELDATIAResultObj.createEldatiaObj", Nothing, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
            End If
            Return RetObjs
        End Function
        ''' <summary>
        ''' Inserts the error-mark block at a representative point of the entity behind
        ''' pEldatiaEntID: a point's position, a curve's start point or a block reference's
        ''' insertion point; other types use the default origin. The mark goes on MarkBlockLayer,
        ''' which is passed to createLayer with colour 7. The block gets pErrString as Bezeichnung
        ''' and the application name as Kategorie. Any exception ends the method silently.
        ''' </summary>
        Sub MarkErrWithBlock(ByRef tTrAct As Transaction, _
                             doc As Bricscad.ApplicationServices.Document, _
                             tErrMarkfile As String, _
                             MarkBlockLayer As String)
            Dim ObjEnt As Entity
            Dim InsertionPnt As Point3d
            Try
                ObjEnt = tTrAct.GetObject(pEldatiaEntID, OpenMode.ForRead)
                Dim ModelSp = TORTERIOAcTools.getModelSpace(tTrAct, doc.Database, OpenMode.ForWrite)
                If TypeOf ObjEnt Is DBPoint Then
                    InsertionPnt = CType(ObjEnt, DBPoint).Position
                End If
                If TypeOf ObjEnt Is Curve Then
                    InsertionPnt = CType(ObjEnt, Curve).StartPoint
                End If
                If TypeOf ObjEnt Is BlockReference Then
                    InsertionPnt = CType(ObjEnt, BlockReference).Position
                End If
                Dim LayerID = TORTERIOAcTools.createLayer(tTrAct, doc.Database, MarkBlockLayer, 7, -1, 0, "", True, True, 0)
                Dim BlRefID = TORTERIOAcTools.BlockRefInsert(tTrAct, ModelSp, tErrMarkfile, InsertionPnt, LayerID, New Scale3d(1, 1, 1), 0, True, TORTERIOMessaging.MsgTypes.Verbose)
                Dim BlRef As BlockReference = tTrAct.GetObject(BlRefID, OpenMode.ForWrite)
                TORTERIOAcTools.BlockRefSetAttValue(tTrAct, BlRef.AttributeCollection, "Bezeichnung", Me.pErrString, False, False)
                TORTERIOAcTools.BlockRefSetAttValue(tTrAct, BlRef.AttributeCollection, "Kategorie", WelroNor.EldatiaEedAppName, False, False)

            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Point sources: a block reference's position, a text position from the helper, or a
        ''' dimension's text position. The Select compares exact type names, so each dimension
        ''' subtype is listed on its own and subclasses of the listed types do not match. Any other
        ''' type yields an empty collection, logged only when CheckGeometryTypes is set;
        ''' createEldatiaObj then records an error result with an empty description.
        ''' </summary>
        Private Shared Function createEldatiaObj_FromPointType(ByRef Ent As Entity, _
                                                           ByRef SelFilter As ELDATIASelectFilter) As DBObjectCollection
            Dim RetObjs As New DBObjectCollection
            Dim PRes As DBPoint = Nothing
            Select Case Ent.GetType.ToString
                Case GetType(BlockReference).ToString
                    PRes = New DBPoint(CType(Ent, BlockReference).Position)
                Case GetType(DBText).ToString
                    PRes = New DBPoint(TORTERIOAcTools.getTextPositionPoint(CType(Ent, DBText)))
                Case GetType(Dimension).ToString, _
                     GetType(AlignedDimension).ToString, _
                     GetType(ArcDimension).ToString, _
                     GetType(DiametricDimension).ToString, _
                     GetType(LineAngularDimension2).ToString, _
                     GetType(OrdinateDimension).ToString, _
                     GetType(Point3AngularDimension).ToString, _
                     GetType(RadialDimension).ToString, _
                     GetType(RadialDimensionLarge).ToString, _
                     GetType(RotatedDimension).ToString
                    PRes = New DBPoint(CType(Ent, Dimension).TextPosition)
                Case Else
                    If SelFilter.CheckGeometryTypes Then
                        TORTERIOMessaging.MessageAdd("Undefinierter AutoCAD-Geometrietyp '" & Ent.GetType.ToString & "' für Objekttyp 'PUNKT' " & _
                                                "(Handle: &h" & Hex(Ent.Handle.Value) & ")", _
                                                "TORTERIO.ELDATIA.ELDATIAGeomLib.ELDATIAResultObj.createEldatiaObj_FromPointType", _
                                                Nothing, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
                    End If
            End Select
            If Not PRes Is Nothing Then RetObjs.Add(PRes)
            Return RetObjs
        End Function
        ''' <summary>
        ''' Line sources: arcs, circles, lines and 2D polylines become new lightweight polylines
        ''' through the helper. A lightweight polyline is copied into a new polyline that is not yet
        ''' in the database, so the source itself is not changed. Every other type, including 3D
        ''' polylines, goes through explodeEnts_toPolyLines, and all of its results are returned.
        ''' </summary>
        Private Shared Function createEldatiaObj_FromLineType(ByRef Ent As Entity, _
                                                          ByRef SelFilter As ELDATIASelectFilter) As DBObjectCollection
            Dim RetObjs As New DBObjectCollection
            Dim PRes As Polyline = Nothing
            Dim PRes2 As DBObjectCollection = Nothing
            '==> Punkte bestimmen
            Select Case Ent.GetType.ToString
                Case GetType(Arc).ToString
                    PRes = TORTERIOAcPLine.createLwPolyWCS(CType(Ent, Arc))
                Case GetType(Circle).ToString
                    PRes = TORTERIOAcPLine.createLwPolyWCS(CType(Ent, Circle))
                Case GetType(Line).ToString
                    PRes = TORTERIOAcPLine.createLwPolyWCS(CType(Ent, Line))
                Case GetType(Polyline).ToString
                    PRes = New Polyline
                    PRes.CopyFrom(Ent)
                Case GetType(Polyline2d).ToString
                    PRes = TORTERIOAcPLine.createLwPolyWCS(CType(Ent, Polyline2d))
                Case Else
                    explodeEnts_toPolyLines(Ent, PRes2)
            End Select
            If Not PRes Is Nothing Then
                RetObjs.Add(PRes)
            End If
            If Not PRes2 Is Nothing AndAlso PRes2.Count > 0 Then
                For Each RO As Entity In PRes2
                    RetObjs.Add(RO)
                Next
            End If

            Return RetObjs
        End Function
        ''' <summary>
        ''' Converts a 2D polyline to a lightweight polyline by sampling it, so arcs become straight
        ''' chords and Z is dropped. The helper receives segdist / 10 and segdist, for example 5 and
        ''' 50 for segdist 50. The closed flag is copied; on an exception Nothing is returned after
        ''' an Information message.
        ''' </summary>
        Private Shared Function Poly2D2LWPoly(ByRef PLine2D As Polyline2d, _
                                              segdist As Double) As Polyline
            Dim RetVal As Polyline = Nothing
            Try
                Dim PLine As New Polyline
                Dim SampledPnts As Point3dCollection = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(PLine2D, segdist / 10, segdist)
                For I As Integer = 0 To SampledPnts.Count - 1
                    PLine.AddVertexAt(I, New Point2d(SampledPnts.Item(I).X, SampledPnts.Item(I).Y), 0, 0, 0)
                Next
                PLine.Closed = PLine2D.Closed
                RetVal = PLine
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung von Polylinie aus 2D-Polylinie", ex, TORTERIOMessaging.MsgTypes.Information, False, Nothing)
            End Try
            Return RetVal
        End Function
        ''' <summary>
        ''' Area sources: lightweight polylines are copied, 2D polylines are sampled, hatches are
        ''' reduced to an outline and circles are sampled into a closed polygon. Unsupported types
        ''' and failed hatches set errDesc and return an empty collection. The resulting outline has
        ''' to be closed, or closable within Tolerance.
        ''' </summary>
        Private Shared Function createEldatiaObj_FromAreaType(ByRef TrAct As Transaction, _
                                                          ByRef Ent As Entity, _
                                                          SegDist As Double, _
                                                          Tolerance As Double, _
                                                          ByRef errDesc As String, _
                                                          ByRef SelFilter As ELDATIASelectFilter, _
                                                          XRefMatrix As Matrix3d) As DBObjectCollection
            Dim RetObjs As New DBObjectCollection
            Dim PRes As Polyline = Nothing
            '==> Punkte bestimmen
            Select Case Ent.GetType.ToString
                Case GetType(Polyline).ToString
                    PRes = New Polyline
                    PRes.CopyFrom(Ent)
                Case GetType(Polyline2d).ToString
                    PRes = Poly2D2LWPoly(CType(Ent, Polyline2d), SegDist)
                Case GetType(Hatch).ToString
                    Dim Area As Double = 0.0
                    Try
                        ' Reading Area can throw for defective hatches; Area then stays 0, and the
                        ' zero-area message below does not replace this error.
                        Area = CType(Ent, Hatch).Area
                    Catch ex As Exception
                        errDesc = "AutoCAD-Schraffur mit AutoCAD-internem Flächenberechnungsfehler 'FLÄCHE' " & _
                                  "(Handle: &h" & Hex(Ent.Handle.Value) & ") kann nicht übernommen werden"
                    End Try
                    ' Only hatches with positive area get outlines. The first outline the helper
                    ' returns is kept; any further outlines are erased when database-resident or
                    ' disposed otherwise, so a hatch with several loops yields a single area.
                    If Area > 0.0 Then
                        Dim DBObjColl As DBObjectCollection = TORTERIOAcHatch.getHatchOutlines(TrAct, CType(Ent, Hatch), SegDist)
                        If Not DBObjColl Is Nothing AndAlso DBObjColl.Count > 0 Then
                            PRes = CType(DBObjColl.Item(0), Polyline)
                            DBObjColl.RemoveAt(0)
                            While DBObjColl.Count > 0
                                If DBObjColl.Item(0).IsTransactionResident Then
                                    DBObjColl.Item(0).Erase()
                                Else
                                    DBObjColl.Item(0).Dispose()
                                End If
                                DBObjColl.RemoveAt(0)
                            End While
                        End If
                    ElseIf errDesc = "" Then
                        errDesc = "AutoCAD-Schraffur mit Fläche = 0 für Objekttyp 'FLÄCHE' " & _
                                  "(Handle: &h" & Hex(Ent.Handle.Value) & ") kann nicht übernommen werden"
                    End If
                Case GetType(Circle).ToString
                    Dim Curve = CType(Ent, Curve)

                    ' Sampled with the fixed values 0.01 and 0.01, whatever SegDist is. Each
                    ' vertex is inserted at index 0, so the polyline holds the samples in reverse
                    ' order; the outline is then marked closed.
                    Dim Coll As Point3dCollection = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(Curve, 0.01, 0.01)
                    Dim plin As New Polyline

                    For Each pnt As Point3d In Coll
                        plin.AddVertexAt(0, New Point2d(pnt.X, pnt.Y), 0, 0, 0)
                    Next
                    plin.Closed = True
                    PRes = plin
                Case Else
                    errDesc = "Undefinierter AutoCAD-Geometrietyp '" & Ent.GetType.ToString & "' für Objekttyp 'FLÄCHE' " & _
                              "(Handle: &h" & Hex(Ent.Handle.Value) & ")"
            End Select
            If Not PRes Is Nothing Then
                If Not PRes.Closed Then
                    ' An open outline whose ends lie closer than Tolerance is closed. The check is
                    ' strict: a gap of exactly Tolerance is rejected here, while
                    ' ELDATIAResultLine.isClosed accepts it.
                    If PRes.StartPoint.DistanceTo(PRes.EndPoint) < Tolerance Then
                        PRes.Closed = True
                    Else
                        errDesc = "Fehler bei Flächenelement: nicht geschlossene Geometrie"
                        PRes.Dispose()
                        PRes = Nothing
                    End If
                End If
            End If
            If Not PRes Is Nothing Then RetObjs.Add(PRes)
            Return RetObjs
        End Function
        ''' <summary>
        ''' Gives every entity ByLayer colour and the destination layer, appends each new one to the
        ''' source's owner (model space or the owning block table record) and registers it with the
        ''' transaction. Each entity is then wrapped in a point, line or area result. Appending must
        ''' come first: SegPnts opens the entity through the transaction by ObjectId, which needs a
        ''' database-resident object.
        ''' </summary>
        Private Shared Function createEldatiaObj_setEntProperties(ByRef TrAct As Transaction, _
                                                              ByRef Ents As DBObjectCollection, _
                                                              ByRef OrigEnt As Entity, _
                                                              ByRef ModSp As BlockTableRecord, _
                                                              ByRef SelFilter As ELDATIASelectFilter, _
                                                              DestLayerID As ObjectId, _
                                                              GewerkID As Integer, _
                                                              ConfigID As Integer, _
                                                              AcadDocName As String, _
                                                              ByRef AttTransColl As Collection, _
                                                              segdist As Double, _
                                                              XRefMatrix As Matrix3d) As List(Of ELDATIAResultObj)
            Dim RetObjs As New List(Of ELDATIAResultObj)
            If Not Ents Is Nothing AndAlso Ents.Count > 0 Then
                For Each Ent As Entity In Ents
                    Ent.Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
                    Ent.LayerId = DestLayerID
                    ' Entities that already belong to the database are not appended again; they
                    ' only get colour and layer set.
                    If Ent.IsNewObject Then
                        If OrigEnt.OwnerId.ToString = ModSp.ObjectId.ToString Then
                            ModSp.AppendEntity(Ent)
                        Else
                            Dim OwnerBlReference = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, OrigEnt.OwnerId, OpenMode.ForWrite), BlockTableRecord)
                            OwnerBlReference.AppendEntity(Ent)
                        End If
                        TrAct.AddNewlyCreatedDBObject(Ent, True)
                    End If
                    If SelFilter.pGeomType = 1 Then
                        Dim RPnt As New ELDATIAResultPoint(Ent.ObjectId, _
                                                       OrigEnt.ObjectId, _
                                                       GewerkID, ConfigID, _
                                                       AcadDocName, _
                                                       OrigEnt.OwnerId.ToString = ModSp.ObjectId.ToString, _
                                                       XRefMatrix)

                        ' Point IDs come from the source: a translated attribute for
                        ' 'BLOCK-ATTRIBUTNAME', the block name for 'BLOCKNAME', the text for
                        ' 'TEXTINHALT'. These comparisons are case-sensitive, unlike
                        ' splitEldatiaLabelTypes, which upper-cases its input. Setting Pnt marks
                        ' the position as evaluated, so getPosition later returns this value
                        ' without applying the XRef matrix.
                        If OrigEnt.GetType.ToString = GetType(BlockReference).ToString Then
                            RPnt.Pnt = CType(OrigEnt, BlockReference).Position
                            If SelFilter.pLabelObjectName = "BLOCK-ATTRIBUTNAME" Then
                                RPnt.pIDResultValue = getTranslatedAttValue(TrAct, CType(OrigEnt, BlockReference), SelFilter.pIDVar, AttTransColl)
                            ElseIf SelFilter.pLabelObjectName = "BLOCKNAME" Then
                                RPnt.pIDResultValue = TORTERIOAcTools.getBlockName(TrAct, CType(OrigEnt, BlockReference), False)
                            End If
                        ElseIf OrigEnt.GetType.ToString = GetType(DBText).ToString Then
                            RPnt.Pnt = TORTERIOAcTools.getTextPositionPoint(CType(OrigEnt, DBText))
                            If SelFilter.pLabelObjectName = "TEXTINHALT" Then
                                RPnt.pIDResultValue = CType(OrigEnt, DBText).TextString
                            End If
                        End If
                        ' The HID value is read for any block reference, including subclasses,
                        ' whatever the label object kind. An empty pIDVar_HID is passed to the
                        ' attribute lookup as is.
                        If TypeOf OrigEnt Is BlockReference Then
                            RPnt.pIDResultValue_HID = getTranslatedAttValue(TrAct, CType(OrigEnt, BlockReference), SelFilter.pIDVar_HID, AttTransColl)
                        End If
                        RetObjs.Add(RPnt)
                    ElseIf SelFilter.pGeomType = 2 Then
                        ' SegPnts runs right after each line or area result is created, so these
                        ' results carry Pnts, Area and pExtents from the start.
                        Dim RPnt As New ELDATIAResultLine(Ent.ObjectId, _
                                                      OrigEnt.ObjectId, _
                                                      GewerkID, ConfigID, _
                                                      AcadDocName, _
                                                      OrigEnt.OwnerId.ToString = ModSp.ObjectId.ToString, _
                                                      XRefMatrix)
                        'Die ELDATIA Hilfspunkte ermitteln
                        RPnt.SegPnts(TrAct, segdist)
                        RetObjs.Add(RPnt)
                    ElseIf SelFilter.pGeomType = 3 Then
                        Dim RPnt As New ELDATIAResultArea(Ent.ObjectId, _
                                                      OrigEnt.ObjectId, _
                                                      GewerkID, ConfigID, _
                                                      AcadDocName, _
                                                      OrigEnt.OwnerId.ToString = ModSp.ObjectId.ToString, _
                                                      XRefMatrix)
                        'Die ELDATIA Hilfspunkte ermitteln
                        RPnt.SegPnts(TrAct, segdist)
                        RetObjs.Add(RPnt)
                    End If
                Next
            End If
            Return RetObjs
        End Function
        ''' <summary>
        ''' Reads an attribute value, applying the translations for this block. A translation item
        ''' matches when its block name equals the block's name and IDVar equals its new or old tag,
        ''' ignoring case. The attribute is then looked up under the old tag first and the new tag
        ''' second, and the first value found wins. Without a matching item, or without
        ''' translations, IDVar is looked up directly. Returns '' for a Nothing block or one without
        ''' attributes.
        ''' </summary>
        Public Shared Function getTranslatedAttValue(ByRef TrAct As Transaction, _
                                                      ByRef BlRef As BlockReference, _
                                                      IDVar As String, _
                                                      ByRef AttTransColl As Collection) As String
            Dim RetVal As String = ""
            If Not BlRef Is Nothing AndAlso _
               Not BlRef.AttributeCollection Is Nothing AndAlso _
               BlRef.AttributeCollection.Count > 0 Then
                If Not AttTransColl Is Nothing AndAlso _
                   AttTransColl.Count > 0 Then
                    Dim BlName As String = TORTERIOAcTools.getBlockName(TrAct, BlRef, False).ToUpper
                    Dim IDVarUp As String = IDVar.ToUpper
                    Dim FoundIt As Boolean = False
                    For Each ATI As ELDATIAAttTranslateItem In AttTransColl
                        If ATI.BlName.ToUpper = BlName AndAlso _
                           (ATI.TagStrNew.ToUpper = IDVarUp OrElse _
                            ATI.TagStrOld.ToUpper = IDVarUp) Then
                            Dim ABrefOld As AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(TrAct, _
                                                                         BlRef.AttributeCollection, _
                                                                         ATI.TagStrOld, _
                                                                         OpenMode.ForRead)
                            If ABrefOld Is Nothing Then 'Versuch die neue Attributbezeichnung zu finden
                                ABrefOld = TORTERIOAcTools.BlockRefGetAttRef(TrAct, _
                                                                        BlRef.AttributeCollection, _
                                                                        ATI.TagStrNew, _
                                                                        OpenMode.ForRead)
                            End If
                            If Not ABrefOld Is Nothing Then
                                RetVal = ABrefOld.TextString
                                FoundIt = True
                                Exit For
                            End If
                        End If
                    Next
                    ' This also covers a matching item whose two tags are both absent on this
                    ' block, so the direct lookup by IDVar still runs.
                    If Not FoundIt Then
                        RetVal = TORTERIOAcTools.BlockRefGetAttValue(TrAct, _
                                                                    BlRef.AttributeCollection, _
                                                                    IDVar)
                    End If
                Else
                    RetVal = TORTERIOAcTools.BlockRefGetAttValue(TrAct, _
                                                            BlRef.AttributeCollection, _
                                                            IDVar)
                End If

            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Writes an attribute value, applying translations. Unlike the reader, only an item whose
        ''' new tag equals IDVar matches, and the value is written to the old tag only. If no item
        ''' matches or the old tag is absent, the value is written under IDVar directly. Returns
        ''' False when the block has no attributes; otherwise True after a translated write, or the
        ''' helper's result.
        ''' </summary>
        Public Shared Function setTranslatedAttValue(ByRef TrAct As Transaction, _
                                                     ByRef BlRef As BlockReference, _
                                                     IDVar As String, _
                                                     IDValue As String, _
                                                     ByRef AttTransColl As Collection) As Boolean
            Dim RetVal As Boolean = False

            If Not BlRef Is Nothing AndAlso _
               Not BlRef.AttributeCollection Is Nothing AndAlso _
               BlRef.AttributeCollection.Count > 0 Then
                If Not AttTransColl Is Nothing AndAlso _
                   AttTransColl.Count > 0 Then
                    Dim BlName As String = TORTERIOAcTools.getBlockName(TrAct, BlRef, False).ToUpper
                    Dim IDVarUp As String = IDVar.ToUpper
                    Dim FoundIt As Boolean = False
                    For Each ATI As ELDATIAAttTranslateItem In AttTransColl
                        If ATI.BlName.ToUpper = BlName AndAlso _
                           ATI.TagStrNew.ToUpper = IDVarUp Then
                            Dim ABrefOld As AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(TrAct, _
                                                                         BlRef.AttributeCollection, _
                                                                         ATI.TagStrOld, _
                                                                         OpenMode.ForWrite)
                            If Not ABrefOld Is Nothing Then
                                ABrefOld.TextString = IDValue
                                RetVal = True
                                FoundIt = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not FoundIt Then
                        RetVal = TORTERIOAcTools.BlockRefSetAttValue(TrAct, _
                                                                BlRef.AttributeCollection, _
                                                                IDVar, _
                                                                IDValue, _
                                                                False, _
                                                                False)
                    End If
                Else
                    RetVal = TORTERIOAcTools.BlockRefSetAttValue(TrAct, _
                                                            BlRef.AttributeCollection, _
                                                            IDVar, _
                                                            IDValue, _
                                                            False, _
                                                            False)
                End If
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Links a result to its source through XData under the ELDATIA app name. It holds a marker
        ''' plus the source handle in hex without prefix, so handle 0x1F4 is stored as "1F4". isGeom
        ''' selects ELDATIA_HANDLE_ID, otherwise ELDATIA_HANDLE_OUTLINE.
        ''' </summary>
        Public Shared Function saveEedData(ByRef EldatiaResEnt As DBObject, _
                                           isGeom As Boolean, _
                                           OrigObject As DBObject) As Boolean
            Dim RetVal As Boolean = False
            Try
                Dim EldatiaEedValue As String = If(isGeom, "ELDATIA_HANDLE_ID", "ELDATIA_HANDLE_OUTLINE")
                Dim rb As New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, EldatiaEedAppName), _
                                           New TypedValue(DxfCode.ExtendedDataAsciiString, EldatiaEedValue), _
                                           New TypedValue(DxfCode.ExtendedDataAsciiString, Hex(OrigObject.Handle.Value)))
                ' Replaces any earlier ELDATIA entry on the entity; failures are logged and return
                ' False.
                EldatiaResEnt.XData = rb
                RetVal = True
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Fehler beim Speichern der EED-Daten an das ELDATIA-ZielElement", "TORTERIO.ELDATIA.ELDATIAGeomLib.ELDATIAResultObj.saveEedData", ex, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
            End Try
            Return RetVal
        End Function
        ''' <summary>
        ''' Adds one hyperlink whose Name is the given text. Existing hyperlinks are kept, so
        ''' repeated calls add further entries. The entity must be open for write.
        ''' </summary>
        Public Shared Sub setHyperlink(ByRef Ent As Entity, HypLnkStr As String)
            Dim HypLnk As New HyperLink
            HypLnk.Name = HypLnkStr
            Ent.Hyperlinks.Add(HypLnk)
        End Sub
        ''' <summary>
        ''' Opens the entity for write through the transaction and passes it to the overload above.
        ''' </summary>
        Public Shared Sub setHyperlink(ByRef TrAct As Transaction, _
                                       ByRef ObjID As ObjectId, _
                                       HypLnkStr As String)
            Dim Ent As Entity = TORTERIOAcTools.getObjectByObjectID(TrAct, _
                                                               ObjID, _
                                                               OpenMode.ForWrite)
            setHyperlink(Ent, HypLnkStr)
        End Sub
        ''' <summary>
        ''' Writes a two-way link. The geometry gets ELDATIA_HANDLE_ID with the label handle, and the
        ''' label gets ELDATIA_HANDLE_OUTLINE with the geometry handle. Errors are swallowed: if the
        ''' label cannot be opened, the geometry keeps its half of the link.
        ''' </summary>
        Public Shared Sub setEedValues(ByRef TrAct As Transaction, _
                                       ByRef GeomResObjID As ObjectId, _
                                       ByRef LabelObjID As ObjectId, _
                                       IDValue As String)
            Try
                Dim GEnt As Entity = TORTERIOAcTools.getObjectByObjectID(TrAct, GeomResObjID, OpenMode.ForWrite)
                Dim rb As New ResultBuffer
                rb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, EldatiaEedAppName))
                rb.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "ELDATIA_HANDLE_ID"))
                rb.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, Hex(LabelObjID.Handle.Value)))
                GEnt.XData = rb

                Dim LEnt As Entity = TORTERIOAcTools.getObjectByObjectID(TrAct, LabelObjID, OpenMode.ForWrite)

                Dim rb2 As New ResultBuffer
                rb2.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, EldatiaEedAppName))
                rb2.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "ELDATIA_HANDLE_OUTLINE"))
                rb2.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, Hex(GeomResObjID.Handle.Value)))
                LEnt.XData = rb2
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Returns cached extents in XRef coordinates. They are recomputed when the text mode
        ''' differs from the cached one, when both minimum coordinates exceed the maximum (an empty
        ''' Extents3d), or when the minimum lies exactly at 0,0, which is also the default. An
        ''' entity whose real minimum is the origin is therefore recomputed on every call.
        ''' </summary>
        Public Function getExtents(ByRef TrAct As Transaction, Optional ByVal IncludeTextExtents As Boolean = False) As Extents3d
            If pExtentsCalculatedWithText <> IncludeTextExtents OrElse _
               ((pExtents.MinPoint.X > pExtents.MaxPoint.X) AndAlso _
                (pExtents.MinPoint.Y > pExtents.MaxPoint.Y)) OrElse _
               (pExtents.MinPoint.X = 0 AndAlso pExtents.MinPoint.Y = 0) Then
                Dim ELDATIAEnt As Entity = TORTERIOAcTools.getObjectByObjectID(TrAct, pEldatiaEntID, OpenMode.ForRead)
                pExtentsCalculatedWithText = IncludeTextExtents
                If IncludeTextExtents Then

                    Dim startPt As Point3d
                    Dim endPt As Point3d
                    ' With text, the helper's corners are used when it reports success; otherwise
                    ' the plain geometric extents are used.
                    If TORTERIOAcTools.getObjectExtents(ELDATIAEnt, startPt, endPt) Then
                        pExtents = New Extents3d(startPt, endPt)
                    Else
                        pExtents = TORTERIOAcTools.getAcadOrigExtents3D(ELDATIAEnt)
                    End If

                Else
                    Try
                        pExtents = TORTERIOAcTools.getAcadOrigExtents3D(ELDATIAEnt)
                    Catch ex As Exception
                        ' A block reference whose extents cannot be read gets a 2 by 2 box around
                        ' its insertion point.
                        If TypeOf ELDATIAEnt Is BlockReference Then
                            Dim BLRef As BlockReference = CType(ELDATIAEnt, BlockReference)
                            pExtents = New Extents3d(New Point3d(BLRef.Position.X - 1, BLRef.Position.Y - 1, 0), _
                                                     New Point3d(BLRef.Position.X + 1, BLRef.Position.Y + 1, 0))
                        End If
                    End Try
                End If
                ' Only the two corners are transformed. If building the box from them throws,
                ' block references fall back to the 2 by 2 box and other types keep the extents
                ' from the step above.
                Dim NewMinPnt As Point3d = pExtents.MinPoint.TransformBy(XRefMatrix)
                Dim NewMaxPnt As Point3d = pExtents.MaxPoint.TransformBy(XRefMatrix)
                Try
                    pExtents = New Extents3d(NewMinPnt, NewMaxPnt)
                Catch ex As Exception
                    If TypeOf ELDATIAEnt Is BlockReference Then
                        Dim BLRef As BlockReference = CType(ELDATIAEnt, BlockReference)
                        pExtents = New Extents3d(New Point3d(BLRef.Position.X - 1, BLRef.Position.Y - 1, 0), _
                                                 New Point3d(BLRef.Position.X + 1, BLRef.Position.Y + 1, 0))
                    End If
                End Try

            Else

            End If
            Return pExtents
        End Function
        ''' <summary>
        ''' Prefers the source entity's layer; the generated entity's layer is used only when the
        ''' source id is invalid.
        ''' </summary>
        Public Function getLayerName(ByRef TrAct As Transaction) As String
            If pOrigEntID.IsValid Then
                Dim Ent = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, pOrigEntID, OpenMode.ForRead), Entity)
                Return Ent.Layer
            Else
                Dim Ent = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, pEldatiaEntID, OpenMode.ForRead), Entity)
                Return Ent.Layer
            End If
        End Function
        ''' <summary>
        ''' Collects the source entity's attributes once and caches them. A text gives one item
        ''' named 'TEXT', a block reference gives one item per attribute with names translated
        ''' through AttTransColl, and any other type gives Nothing. Later calls return the cache and
        ''' ignore AttTransColl. On an exception the items gathered so far are cached and the lookup
        ''' is not retried.
        ''' </summary>
        Public Function getAttributes(ByRef TrAct As Transaction, _
                                      ByRef AttTransColl As Collection) As List(Of ELDATIAResultAttItem)
            Dim RetLst As List(Of ELDATIAResultAttItem) = pAttributes
            If Not pAttributesEvaluated Then
                Try
                    Dim Ent = TORTERIOAcTools.getEntityByObjectID(TrAct, pOrigEntID, OpenMode.ForRead)
                    Dim typeStr As String = Ent.GetType.ToString
                    If typeStr = GetType(DBText).ToString Then
                        If RetLst Is Nothing Then RetLst = New List(Of ELDATIAResultAttItem)
                        RetLst.Add(New ELDATIAResultAttItem("TEXT", CType(Ent, DBText).TextString))
                    ElseIf typeStr = GetType(BlockReference).ToString Then
                        Dim BlRef As BlockReference = CType(Ent, BlockReference)
                        If Not BlRef.AttributeCollection Is Nothing AndAlso _
                           BlRef.AttributeCollection.Count > 0 Then
                            Dim BlName As String = TORTERIOAcTools.getBlockName(TrAct, BlRef, True)
                            For Each AttRefID As ObjectId In BlRef.AttributeCollection
                                Dim AttRef As AttributeReference
                                AttRef = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, AttRefID, OpenMode.ForRead), AttributeReference)
                                If RetLst Is Nothing Then RetLst = New List(Of ELDATIAResultAttItem)
                                RetLst.Add(New ELDATIAResultAttItem(AttRef.Tag, _
                                                                AttRef.TextString, _
                                                                BlName, _
                                                                AttTransColl, _
                                                                AttRef.Position, _
                                                                AttRef.AlignmentPoint))
                            Next
                        End If

                    Else
                    End If
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Unbekannter Fehler bei der Ermittlung der attributiven Werte", _
                                            "TORTERIO.ELDATIA.WelroNor.ELDATIAResultObj.getAttributes", ex, _
                                            TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
                End Try
                pAttributes = RetLst
                pAttributesEvaluated = True
            End If
            Return RetLst
        End Function
        ''' <summary>
        ''' Samples the generated curve, or the source when the generated id is invalid, in XRef
        ''' coordinates and transforms it back afterwards, which is why it opens the object for
        ''' write. SegSize 50 reaches the helper as 0.5. Objects that are not curves give Nothing.
        ''' </summary>
        Public Function getSegmentedVertizes(ByRef TrAct As Transaction, _
                                             SegSize As Double) As Point3dCollection
            Dim RetVal As Point3dCollection = Nothing
            Dim DBROId As ObjectId = pEldatiaEntID
            If Not DBROId.IsValid Then DBROId = pOrigEntID
            Dim DBRO As Curve = TryCast(TORTERIOAcTools.getObjectByObjectID(TrAct, DBROId, OpenMode.ForWrite), Curve)
            If Not DBRO Is Nothing Then
                DBRO.TransformBy(XRefMatrix)
                RetVal = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(DBRO, SegSize / 100, 0.001)
                DBRO.TransformBy(XRefMatrix.Inverse)
            End If

            Return RetVal
        End Function
        ''' <summary>
        ''' Appends the trimmed text plus CRLF and ignores text that is blank. Calls with 'a ' and
        ''' 'b' leave 'a' CRLF 'b' CRLF, which getNode flattens into one line.
        ''' </summary>
        Public Sub addErrString(ErrStr As String)
            If ErrStr.Trim.Length > 0 Then
                pErrString &= ErrStr.Trim & ControlChars.CrLf
            End If
        End Sub
        Public Function hasErrors() As Boolean
            Return (pErrString.Length > 0)
        End Function
        ''' <remarks>reads the DrawingName without path (AcadDocName)</remarks>
        Public Function getAcadFileName() As String
            Return My.Computer.FileSystem.GetName(pAcadDocName)
        End Function
        ''' <summary>
        ''' Builds a tree node whose text is a German type prefix plus the flattened error text,
        ''' with CR and LF each turned into two spaces, and this object as Tag. The type check is
        ''' exact, so a subclass not listed gets neither prefix nor Tag. An area whose message
        ''' contains 'Mehr als ein Label' gets one child node per label. Every node whose source is
        ''' outside model space gets a suffix.
        ''' </summary>
        Public Function getNode() As System.Windows.Forms.TreeNode
            Dim RetNode As New System.Windows.Forms.TreeNode
            Dim msgStr As String = pErrString.Replace(ControlChars.Cr, "  ").Replace(ControlChars.Lf, "  ").Trim
            Dim typeStr As String = Me.GetType.ToString
            If typeStr = GetType(ELDATIAResultArea).ToString Then
                RetNode.Text = "Fläche: " & msgStr
                RetNode.Tag = Me
                If msgStr Like "*Mehr als ein Label*" Then
                    Dim Area As ELDATIAResultArea = CType(Me, ELDATIAResultArea)
                    For Each Lbl As ELDATIAResultLabel In Area.pLabelObjs
                        Dim SubNode As System.Windows.Forms.TreeNode = Lbl.getNode
                        SubNode.Text = "Mehrfachlabel in Fläche"
                        RetNode.Nodes.Add(SubNode)
                    Next
                End If
            ElseIf typeStr = GetType(ELDATIAResultLine).ToString Then
                RetNode.Text = "Linie: " & msgStr
                RetNode.Tag = Me
            ElseIf typeStr = GetType(ELDATIAResultPoint).ToString Then
                RetNode.Text = "Punkt: " & msgStr
                RetNode.Tag = Me
            ElseIf typeStr = GetType(ELDATIAResultLabel).ToString Then
                RetNode.Text = "Label: " & msgStr
                RetNode.Tag = Me
            ElseIf typeStr = GetType(ELDATIAResultErrorObj).ToString Then
                RetNode.Text = "Fehler: " & msgStr
                RetNode.Tag = Me
            End If
            If Not Me.pOrigEntInModelSpace Then
                RetNode.Text &= " (nicht in Modellbereich)"
            End If
            Return RetNode
        End Function
        ''' <summary>
        ''' Tests Pnt against the sampled outline in Pnts, so SegPnts must have run and Pnt must be
        ''' in XRef coordinates. A positive mmath result (inside or on the boundary) is then
        ''' confirmed by the ray method on a temporary 3D polyline through the same points, with 5
        ''' passes and 5 allowed fails. mmath.Tolerance is shared, so this call changes it for every
        ''' later test.
        ''' </summary>
        Function isInsidePolygon(Pnt As Point3d, Tolerance As Double) As Boolean
            Dim RetVal As Boolean = False
            Dim pl3d As Polyline3d
            Try
                mmath.Tolerance = Tolerance
                RetVal = (mmath.PointInArea(Pnt, Pnts) = 1 OrElse _
                          mmath.PointOnArea(Pnts, Pnt))
                If RetVal Then
                    pl3d = New Polyline3d(Poly3dType.SimplePoly, Pnts, True)
                    Dim ml As New MPolygon_TORTERIO(pl3d)

                    RetVal = isInsidePolygon_OLD(CType(pl3d, Curve), Pnt, Tolerance, 5, 5)
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Fehler bei Ermittlung 'Punkt in Fläche' (OOC)", _
                                        "TORTERIO.ELDATIA.WelroNor.isInsidePolygon", ex, _
                                        TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
            Finally
                ' The 3D polyline is in no database, so it is disposed here.
                If pl3d IsNot Nothing Then pl3d.Dispose()

            End Try
            Return RetVal
        End Function
        ''' <summary>
        ''' Samples OriCurve with segdist / 100 and 0.001 and checks inside-or-on-boundary with the
        ''' mmath helpers; both branches sample the same way. The sample collection is disposed
        ''' after the test, and any exception is logged and gives False.
        ''' </summary>
        Public Shared Function isInsidePolygon(ByRef OriCurve As Curve, _
                                               Pnt As Point3d, _
                                               Tolerance As Double, _
                                                segdist As Double, _
                                               NumberOfPasses As Integer, _
                               NumberOfAllowedFails As Integer) As Boolean
            Dim RetVal As Boolean = False
            Dim PCOLL As Point3dCollection
            Try
                PCOLL = New Point3dCollection
                If TypeOf OriCurve Is Polyline Then
                    PCOLL = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(OriCurve, segdist / 100, 0.001)
                Else
                    PCOLL = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(OriCurve, segdist / 100, 0.001)
                End If

                mmath.Tolerance = Tolerance
                RetVal = (mmath.PointInArea(Pnt, PCOLL) = 1 OrElse _
                          mmath.PointOnArea(PCOLL, Pnt))

                PCOLL.Dispose()
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Fehler bei Ermittlung 'Punkt in Fläche' (OOC)", _
                                        "TORTERIO.ELDATIA.WelroNor.isInsidePolygon", ex, _
                                        TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
            Finally

            End Try
            Return RetVal
        End Function
        ''' <summary>
        ''' Point-on-line test against the line result's sampled Pnts at the given tolerance. Pnts
        ''' comes from SegPnts and is in XRef coordinates, so Pnt has to be given in those
        ''' coordinates too.
        ''' </summary>
        Public Shared Function isonLine(ByRef OriCurve As ELDATIAResultLine, _
                                        Pnt As Point3d, _
                                        Tolerance As Double, _
                                        segdist As Double, _
                                        NumberOfPasses As Integer, _
                                        NumberOfAllowedFails As Integer) As Boolean
            Dim RetVal As Boolean = False
            Try
                mmath.Tolerance = Tolerance
                RetVal = mmath.PointOnArea(OriCurve.Pnts, Pnt)
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Fehler bei Ermittlung 'Punkt in Fläche' (OOC)", _
                                        "TORTERIO.ELDATIA.WelroNor.isInsidePolygon", ex, _
                                        TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
            Finally

            End Try
            Return RetVal
        End Function

        ''' <summary>
        ''' Test against an area result: a quick reject against pExtents widened by Tolerance, then
        ''' the mmath inside-or-on test on Pnts. Both come from SegPnts in XRef coordinates, so Pnt
        ''' must be given in those coordinates too.
        ''' </summary>
        Public Shared Function isInsidePolygon(ByRef OriCurve As ELDATIAResultArea, _
                                               Pnt As Point3d, _
                                               Tolerance As Double, _
                                                segdist As Double, _
                                               NumberOfPasses As Integer, _
                               NumberOfAllowedFails As Integer) As Boolean
            Dim RetVal As Boolean = False

            Try
                mmath.Tolerance = Tolerance

                If isinExtents(Pnt, OriCurve.pExtents, Tolerance) Then
                    RetVal = (mmath.PointInArea(Pnt, OriCurve.Pnts) = 1 OrElse _
                                       mmath.PointOnArea(OriCurve.Pnts, Pnt))
                Else
                    RetVal = False
                End If

            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Fehler bei Ermittlung 'Punkt in Fläche' (OOC)", _
                                        "TORTERIO.ELDATIA.WelroNor.isInsidePolygon", ex, _
                                        TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
            Finally

            End Try
            Return RetVal
        End Function
        ''' <summary>
        ''' Uses strict comparisons on each side: with extents 0,0 to 10,10 and tol 0.5, x = -0.5 is
        ''' rejected and x = -0.4 accepted. Z is ignored.
        ''' </summary>
        Private Shared Function isinExtents(pnt As Point3d, exts As Extents3d, tol As Double) As Boolean
            If ((exts.MinPoint.X - tol) < pnt.X AndAlso (exts.MinPoint.Y - tol) < pnt.Y) AndAlso _
            (pnt.X < (exts.MaxPoint.X + tol) AndAlso pnt.Y < (exts.MaxPoint.Y + tol)) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Ray-casting vote. The first ray starts at Pnt and points away from the curve's start
        ''' point, rotated by pi about Pnt. Each pass counts intersections. No intersection stops
        ''' the loop and gives False. An odd count, or two points within Tolerance (a single touch),
        ''' votes inside. Exactly two separate points vote inside only when an odd number of edge
        ''' contacts with the stretch-point polygon is found, and outside otherwise. Other even
        ''' counts vote outside.
        ''' </summary>
        Public Shared Function isInsidePolygon_OLD(ByRef OriCurve As Curve, _
                                               Pnt As Point3d, _
                                               Tolerance As Double, _
                                               NumberOfPasses As Integer, _
                                               NumberOfAllowedFails As Integer) As Boolean
            Dim RetVal As Boolean = False
            Dim Strahl As Ray = Nothing
            Try
                Dim PasOdd As Integer = 0
                Dim PasEven As Integer = 0
                Dim PasValid As Integer = 0
                Dim PasEscape As Boolean = False
                Dim stretchpoints As New Point3dCollection
                OriCurve.GetStretchPoints(stretchpoints)
                Strahl = New Ray
                Strahl.BasePoint = Pnt
                Strahl.SecondPoint = OriCurve.StartPoint
                Strahl.TransformBy(Matrix3d.Rotation(Math.PI, New Vector3d(0, 0, 1), Pnt))
                ' Starting direction angle of the ray; the rotations below add to this value.
                Dim RadStart As Double = TORTERIOAcTools.getAngle(Strahl.BasePoint, Strahl.SecondPoint)
                Dim PasCount As Integer = 0
                While PasCount < NumberOfPasses AndAlso Not PasEscape
                    Dim InterSectPntsColl As New Point3dCollection
                    WelroNor_Versioned.Intersectwith(OriCurve, Strahl, InterSectPntsColl)
                    If InterSectPntsColl Is Nothing OrElse _
                     InterSectPntsColl.Count = 0 Then
                        PasEscape = True
                    Else
                        PasValid += 1
                        If InterSectPntsColl.Count Mod 2 = 1 Then
                            PasOdd += 1
                        ElseIf InterSectPntsColl.Count = 2 AndAlso _
                               InterSectPntsColl(0).DistanceTo(InterSectPntsColl(1)) <= Tolerance Then
                            PasOdd += 1
                        ElseIf InterSectPntsColl.Count = 2 Then
                            Dim OccurTouch As Integer = 0
                            For I As Integer = 0 To InterSectPntsColl.Count - 1
                                ' Edges run between consecutive stretch points, with a closing
                                ' edge from the last point back to the first. Each temporary line
                                ' is disposed right after use.
                                For EdgeIndex As Integer = 0 To stretchpoints.Count - 1
                                    Dim EdgeLine As Line = Nothing
                                    If EdgeIndex < stretchpoints.Count - 1 Then
                                        EdgeLine = New Line(stretchpoints(EdgeIndex), stretchpoints(EdgeIndex + 1))
                                    Else
                                        EdgeLine = New Line(stretchpoints(EdgeIndex), stretchpoints(0))
                                    End If
                                    If InterSectPntsColl(I).DistanceTo(EdgeLine.GetClosestPointTo(InterSectPntsColl(I), False)) <= Tolerance Then
                                        OccurTouch += 1
                                    End If
                                    EdgeLine.Dispose()
                                    EdgeLine = Nothing
                                Next
                            Next
                            If OccurTouch Mod 2 = 1 Then
                                PasOdd += 1
                            Else
                                PasEven += 1
                            End If
                        Else
                            PasEven += 1
                        End If
                    End If
                    PasCount += 1
                    ' After pass n the angle grows by 3*pi/n, and the ray is rotated by the whole
                    ' accumulated angle, including the starting value. The increments are 3*pi
                    ' after the first pass, 1.5*pi after the second and pi after the third.
                    RadStart += (Math.PI * 3) / PasCount
                    Strahl.TransformBy(Matrix3d.Rotation(RadStart, New Vector3d(0, 0, 1), Pnt))
                End While
                ' Inside when the odd votes reach the valid passes minus the allowed fails, and
                ' outside when the even votes do. With 5 passes and 5 allowed fails, as the
                ' instance method passes, the threshold is 0, so the result is True whenever no
                ' pass escaped. Undecided cases are logged and return False.
                If PasEscape Then
                    RetVal = False
                ElseIf PasOdd >= PasValid - NumberOfAllowedFails Then
                    RetVal = True
                ElseIf PasEven >= PasValid - NumberOfAllowedFails Then
                    RetVal = False
                Else
                    TORTERIOMessaging.MessageAdd("Fehler bei Punkt innen/aussen-Ermittlung(Handle: " & OriCurve.Handle.ToString & ")", _
                                            "TORTERIO.ELDATIA.WelroNor.ELDATIAResultObj.isInsidePolygon", Nothing, _
                                            TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
                End If


            Catch ex As Exception

                TORTERIOMessaging.MessageAdd("Fehler bei Ermittlung 'Punkt in Fläche' (Strahlenmethode)(Handle: " & OriCurve.Handle.ToString & ")", _
                                        "TORTERIO.ELDATIA.WelroNor.isInsidePolygon", ex, _
                                        TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
            Finally
                ' The ray is not in any database, so it is disposed here on every path.
                If Not Strahl Is Nothing Then
                    Strahl.Dispose()
                    Strahl = Nothing
                End If
            End Try
            Return RetVal
        End Function
        ''' <summary>
        ''' GewerkItem Nothing means all Gewerke. Labels are excluded by exact type unless
        ''' IncludeLabels is set. Always returns a list, empty for a Nothing source.
        ''' </summary>
        Public Shared Function getFilteredObjs(ByRef SourceObjs As List(Of ELDATIAResultObj), _
                                               ByRef GewerkItem As ELDATIAGewerkItem, _
                                               IncludeLabels As Boolean) As List(Of ELDATIAResultObj)
            Dim RetVal As New List(Of ELDATIAResultObj)
            If Not SourceObjs Is Nothing Then
                If Not GewerkItem Is Nothing Then
                    For Each ROI As ELDATIAResultObj In SourceObjs
                        If ROI.pGewerkID = GewerkItem.GewerkID Then
                            If IncludeLabels OrElse Not ROI.GetType.Equals(GetType(ELDATIAResultLabel)) Then
                                RetVal.Add(ROI)
                            End If
                        End If
                    Next
                Else
                    If IncludeLabels Then
                        RetVal.AddRange(SourceObjs)
                    Else
                        For Each ROI As ELDATIAResultObj In SourceObjs
                            If Not ROI.GetType.Equals(GetType(ELDATIAResultLabel)) Then
                                RetVal.Add(ROI)
                            End If
                        Next
                    End If
                End If
            End If
            Return RetVal
        End Function

    End Class
    ''' <summary>
    ''' Area result. Unlike ELDATIAResultLine, it creates its label list in the constructor, so
    ''' Labels starts as an empty list rather than Nothing.
    ''' </summary>
    Public Class ELDATIAResultArea
        Inherits ELDATIAResultObj
        Public pLabelObjs As List(Of ELDATIAResultLabel)
        Sub New(AreaObjID As ObjectId, _
                OrigEntID As ObjectId, _
                GewerkID As Integer, _
                ConfigID As Integer, _
                AcadDocName As String, _
                isOnModelSpace As Boolean, _
                XRefMatrix As Matrix3d)
            MyBase.New(AreaObjID, OrigEntID, GewerkID, ConfigID, AcadDocName, isOnModelSpace, XRefMatrix)
            pLabelObjs = New List(Of ELDATIAResultLabel)
        End Sub
        ''' <summary>
        ''' Constructor that chains to the one above and starts with one label.
        ''' </summary>
        Sub New(AreaObjID As ObjectId, OrigEntID As ObjectId, LabelObj As ELDATIAResultLabel, _
                GewerkID As Integer, ConfigID As Integer, _
                AcadDocName As String, isOnModelSpace As Boolean, _
                XRefMatrix As Matrix3d)
            Me.New(AreaObjID, OrigEntID, GewerkID, ConfigID, AcadDocName, isOnModelSpace, XRefMatrix)
            Me.pLabelObjs.Add(LabelObj)
        End Sub
        Public ReadOnly Property Labels As List(Of ELDATIAResultLabel)
            Get
                Return pLabelObjs
            End Get
        End Property
        ''' <summary>
        ''' An ID counts only when it is not Nothing and not blank after trimming, so '  ' is
        ''' rejected.
        ''' </summary>
        Public Overrides Function IDisOK() As Boolean
            Return (Not pIDResultValue Is Nothing AndAlso _
                     pIDResultValue.Trim <> "")
        End Function
        ''' <summary>
        ''' Appends without checking for duplicates, so adding the same label twice lists it twice.
        ''' </summary>
        Public Function addLabel(ByRef Label As ELDATIAResultLabel) As Boolean
            If pLabelObjs Is Nothing Then pLabelObjs = New List(Of ELDATIAResultLabel)
            pLabelObjs.Add(Label)

        End Function
        ''' <summary>
        ''' Removes the first label whose source ObjectId matches Label's. The loop must exit right
        ''' after Remove, because changing a List during For Each makes the next iteration throw.
        ''' </summary>
        Public Function removeLabel(ByRef Label As ELDATIAResultLabel) As Boolean
            If Not pLabelObjs Is Nothing Then
                For Each RL As ELDATIAResultLabel In pLabelObjs
                    If RL.pOrigEntID = Label.pOrigEntID Then
                        pLabelObjs.Remove(RL)
                        Exit For
                    End If
                Next
            End If
        End Function
        ''' <summary>
        ''' Opens the generated entity as a lightweight polyline in the requested mode. Invalid or
        ''' erased ids give Nothing without a message. An entity that is not a polyline makes the
        ''' cast throw, which is logged as Information and also gives Nothing.
        ''' </summary>
        Public Function getEldatiaPoly(ByRef TrAct As Transaction, _
                                   OpenMode As OpenMode) As Polyline
            Dim RetVal As Polyline = Nothing

            If pEldatiaEntID.IsValid AndAlso Not pEldatiaEntID.IsErased Then
                Try
                    Dim Pl As Polyline = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, pEldatiaEntID, OpenMode), Polyline)
                    If Not Pl Is Nothing Then RetVal = Pl
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Fehler bei Zugriff auf ELDATIA-Polylinie", _
                                            "TORTERIO.ELDATIA.WelroNor.ELDATIAResultArea.getEldatiaPoly", ex, _
                                            TORTERIOMessaging.MsgTypes.Information, False, Nothing)
                End Try
            End If

            Return RetVal
        End Function
        ''' <summary>
        ''' Area and length are read from the stored entity in untransformed coordinates, unlike the
        ''' Area field, which SegPnts computes after applying the XRef matrix.
        ''' </summary>
        Public Function getArea(ByRef TrAct As Transaction) As Double
            Return CType(TORTERIOAcTools.getObjectByObjectID(TrAct, pEldatiaEntID, OpenMode.ForRead), Curve).Area
        End Function
        Public Function getLength(ByRef TrAct As Transaction) As Double
            Dim Curve As Curve = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, pEldatiaEntID, OpenMode.ForRead), Curve)
            Return TORTERIOAcTools.CurveLength(Curve)
        End Function
        ''' <summary>
        ''' Returns the attribute string of the single label. With no label, or with more than one,
        ''' the result is empty.
        ''' </summary>
        Public Function getAttributesSqlStr(ByRef TrAct As Transaction, _
                                            ByRef AttTransColl As Collection) As String
            Dim RetVal As String = ""
            If Not pLabelObjs Is Nothing AndAlso _
               pLabelObjs.Count = 1 Then
                Dim Lbl As ELDATIAResultLabel = pLabelObjs.Item(0)
                RetVal = Lbl.getAttributesSqlStr(TrAct, AttTransColl)
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Checks whether any vertex of this area's polyline lies inside or on the given curve,
        ''' which is sampled with Segdist / 100. Only vertices are tested, so an area whose edges
        ''' cross the curve while all its vertices lie outside yields False. An invalid generated id
        ''' returns False.
        ''' </summary>
        Public Function isInsidePolylineCrossing(ByRef TrAct As Transaction, _
                                                 ByRef Curve As Curve, _
                                                 Tolerance As Double, _
                                                 Segdist As Double, _
                                                 NumberOfPasses As Integer, _
                                                 NumberOfAllowedFails As Integer) As Boolean
            Dim RetVal As Boolean = False
            If pEldatiaEntID.IsValid Then
                Dim ELDATIAPoly As Curve = getEldatiaPoly(TrAct, OpenMode.ForRead)
                Dim StretchPnts As New Point3dCollection
                ELDATIAPoly.GetStretchPoints(StretchPnts)
                If Not StretchPnts Is Nothing AndAlso _
                   StretchPnts.Count > 0 Then
                    '==> Irgend ein Punkt von der Fläche innerhalb der Linie???!!
                    For Each QPnt As Point3d In StretchPnts
                        If ELDATIAResultObj.isInsidePolygon(Curve, QPnt, Tolerance, Segdist, NumberOfPasses, NumberOfAllowedFails) Then
                            RetVal = True
                            Exit For
                        End If
                    Next
                End If
            Else
                Debug.Print("")
            End If
            Return RetVal
        End Function

    End Class
    ''' <summary>
    ''' Line result. Its label list is created by addLabel, so Labels stays Nothing until the first
    ''' label is added.
    ''' </summary>
    Public Class ELDATIAResultLine
        Inherits ELDATIAResultObj
        Public pLabelObjs As List(Of ELDATIAResultLabel)
        Sub New(LineObjID As ObjectId, _
                OrigEntID As ObjectId, _
                GewerkID As Integer, _
                ConfigID As Integer, _
                AcadDocName As String, _
                isOnModelSpace As Boolean, _
                XRefMatrix As Matrix3d)
            MyBase.New(LineObjID, OrigEntID, GewerkID, ConfigID, AcadDocName, isOnModelSpace, XRefMatrix)
        End Sub
        Public Function addLabel(ByRef Label As ELDATIAResultLabel) As Boolean
            If pLabelObjs Is Nothing Then pLabelObjs = New List(Of ELDATIAResultLabel)
            pLabelObjs.Add(Label)

        End Function
        Public ReadOnly Property Labels As List(Of ELDATIAResultLabel)
            Get
                Return pLabelObjs
            End Get
        End Property
        ''' <summary>
        ''' Lines accept any ID value, including an empty one.
        ''' </summary>
        Public Overrides Function IDisOK() As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Start and end points of the stored entity, in untransformed coordinates.
        ''' </summary>
        Public Function getPntsStartEnd(ByRef TrAct As Transaction) As Point3d()
            Dim Retpnts(1) As Point3d
            Dim Crv As Curve
            Crv = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, pEldatiaEntID, OpenMode.ForRead), Curve)
            Retpnts(0) = Crv.StartPoint
            Retpnts(1) = Crv.EndPoint

            Return Retpnts
        End Function
        ''' <summary>
        ''' Accepts a curve flagged as closed, or one whose ends lie within Tolerance (inclusive),
        ''' and falls back to the source entity when the generated id is invalid. An object that is
        ''' not a curve makes the cast throw.
        ''' </summary>
        Public Function isClosed(ByRef TrAct As Transaction, _
                                 Tolerance As Double) As Boolean
            Dim RetVal As Boolean = False
            Dim DBROId As ObjectId = pEldatiaEntID
            If Not DBROId.IsValid Then DBROId = pOrigEntID
            Dim DBL As Curve = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, DBROId, OpenMode.ForRead), Curve)
            If Not DBL Is Nothing Then
                If DBL.Closed Then
                    RetVal = True
                Else
                    If DBL.StartPoint.DistanceTo(DBL.EndPoint) <= Tolerance Then RetVal = True
                End If
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Same lookup as ELDATIAResultArea.getEldatiaPoly, including the logged cast failure for
        ''' entities that are not polylines.
        ''' </summary>
        Public Function getEldatiaPoly(ByRef TrAct As Transaction, _
                                   OpenMode As OpenMode) As Polyline
            Dim RetVal As Polyline = Nothing

            If pEldatiaEntID.IsValid AndAlso Not pEldatiaEntID.IsErased Then
                Try
                    Dim Pl As Polyline = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, pEldatiaEntID, OpenMode), Polyline)
                    If Not Pl Is Nothing Then RetVal = Pl
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Fehler bei Zugriff auf ELDATIA-Polylinie", _
                                            "TORTERIO.ELDATIA.WelroNor.ELDATIAResultArea.getEldatiaPoly", ex, _
                                            TORTERIOMessaging.MsgTypes.Information, False, Nothing)
                End Try
            End If

            Return RetVal
        End Function
    End Class
    ''' <summary>
    ''' Point result whose position, rotation, scale and block name are each read from the source
    ''' entity on first request and then served from their cached fields.
    ''' </summary>
    Public Class ELDATIAResultPoint
        Inherits ELDATIAResultObj
        Private pBlockName As String = ""
        Private pBlockNameIsEvaluated As Boolean = False
        Private pPnt As Point3d
        Private pPntIsEvaluated As Boolean = False
        Private pRot As Double = 0.0
        Private pRotIsEvaluated As Boolean = False
        Private pScale As Scale3d
        Private pScaleIsEvaluated As Boolean = False
        Sub New(PointObjID As ObjectId, _
                OrigEntID As ObjectId, _
                GewerkID As Integer, _
                ConfigID As Integer, _
                AcadDocName As String, _
                isOnModelSpace As Boolean, _
                XRefMatrix As Matrix3d)
            MyBase.New(PointObjID, OrigEntID, GewerkID, ConfigID, AcadDocName, isOnModelSpace, XRefMatrix)
        End Sub
        ''' <summary>
        ''' Reports '&lt;not evaluated&gt;' until getBlockName has run; reading this property never
        ''' touches the database.
        ''' </summary>
        Public ReadOnly Property BlockName As String
            Get
                If pBlockNameIsEvaluated Then
                    Return pBlockName
                Else
                    Return "<not evaluated>"
                End If
            End Get
        End Property
        ''' <summary>
        ''' Returns the stored value as is. Before Pnt or getPosition has set it, this is the
        ''' default point at the origin.
        ''' </summary>
        Public ReadOnly Property Point As Point3d
            Get
                Return pPnt
            End Get

        End Property
        ''' <summary>
        ''' Hidden from property grids. Setting it marks the position as evaluated, so getPosition
        ''' returns this value unchanged.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public WriteOnly Property Pnt As Point3d
            Set(value As Point3d)
                pPnt = value
                pPntIsEvaluated = True
            End Set
        End Property
        ''' <summary>
        ''' Any text that is not empty counts, even blanks, unlike areas and labels, which trim
        ''' first.
        ''' </summary>
        Public Overrides Function IDisOK() As Boolean
            Return (pIDResultValue <> String.Empty)
        End Function
        ''' <summary>
        ''' Reads the position of a point, block reference or text after temporarily applying the
        ''' XRef matrix, which is why it opens the entity for write, and caches it. Other source
        ''' types leave the default origin, which is cached as well.
        ''' </summary>
        Public Function getPosition(ByRef TrAct As Transaction) As Point3d
            Dim RetVal As Point3d
            If Not pPntIsEvaluated Then
                Dim Ent As Entity = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, pOrigEntID, OpenMode.ForWrite), Entity)
                Ent.TransformBy(Me.XRefMatrix)
                Dim typeStr As String = Ent.GetType.ToString
                If typeStr = GetType(DBPoint).ToString Then
                    RetVal = CType(Ent, DBPoint).Position
                ElseIf typeStr = GetType(BlockReference).ToString Then
                    RetVal = CType(Ent, BlockReference).Position
                ElseIf typeStr = GetType(DBText).ToString Then
                    RetVal = TORTERIOAcTools.getTextPositionPoint(CType(Ent, DBText))
                End If
                Ent.TransformBy(Me.XRefMatrix.Inverse)
                pPnt = RetVal
                pPntIsEvaluated = True
            Else
                RetVal = pPnt
            End If
            Return RetVal

        End Function
        ''' <summary>
        ''' Rotation is read after the XRef transform, so it includes any XRef rotation. Points and
        ''' other types give 0, and the value is cached.
        ''' </summary>
        Public Function getRotation(ByRef TrAct As Transaction) As Double
            Dim RetVal As Double = 0.0
            If Not pRotIsEvaluated Then
                Dim Ent As Entity = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, pOrigEntID, OpenMode.ForWrite), Entity)
                Ent.TransformBy(Me.XRefMatrix)
                Dim typeStr As String = Ent.GetType.ToString
                If typeStr = GetType(DBPoint).ToString Then
                    RetVal = 0.0
                ElseIf typeStr = GetType(BlockReference).ToString Then
                    RetVal = CType(Ent, BlockReference).Rotation
                ElseIf typeStr = GetType(DBText).ToString Then
                    RetVal = CType(Ent, DBText).Rotation
                End If
                Ent.TransformBy(Me.XRefMatrix.Inverse)
                pRot = RetVal
                pRotIsEvaluated = True
            Else
                RetVal = pRot
            End If
            Return RetVal

        End Function

        ''' <summary>
        ''' Scale is read without the XRef transform, so XRef scaling is not included. Texts report
        ''' their width factor on all three axes. Other types leave the default Scale3d, which is
        ''' cached.
        ''' </summary>
        Public Function getScale(ByRef TrAct As Transaction) As Scale3d
            Dim RetVal As Scale3d
            If Not pScaleIsEvaluated Then
                Dim Ent As DBObject = TORTERIOAcTools.getObjectByObjectID(TrAct, pOrigEntID, OpenMode.ForRead)
                Dim typeStr As String = Ent.GetType.ToString
                If typeStr = GetType(DBPoint).ToString Then
                    RetVal = New Scale3d(1.0, 1.0, 1.0)
                ElseIf typeStr = GetType(BlockReference).ToString Then
                    RetVal = CType(Ent, BlockReference).ScaleFactors
                ElseIf typeStr = GetType(DBText).ToString Then
                    RetVal = New Scale3d(CType(Ent, DBText).WidthFactor, _
                                         CType(Ent, DBText).WidthFactor, _
                                         CType(Ent, DBText).WidthFactor)
                End If
                pScale = RetVal
                pScaleIsEvaluated = True
            Else
                RetVal = pScale
            End If
            Return RetVal

        End Function

        ''' <summary>
        ''' Only block references yield a name. Points, texts and other types give '', which is
        ''' cached like the rest.
        ''' </summary>
        Public Function getBlockName(ByRef TrAct As Transaction) As String
            Dim RetVal As String = ""
            If Not pBlockNameIsEvaluated Then
                Dim Ent As DBObject = TORTERIOAcTools.getObjectByObjectID(TrAct, pOrigEntID, OpenMode.ForRead)
                Dim typeStr As String = Ent.GetType.ToString
                If typeStr = GetType(DBPoint).ToString Then
                    RetVal = ""
                ElseIf typeStr = GetType(BlockReference).ToString Then
                    RetVal = TORTERIOAcTools.getBlockName(TrAct, CType(Ent, BlockReference), True)
                ElseIf typeStr = GetType(DBText).ToString Then
                    RetVal = ""
                End If
                pBlockName = RetVal
                pBlockNameIsEvaluated = True
            Else
                RetVal = pBlockName
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' The result starts with EldatiaDbSep02, followed by one NAME:value pair per attribute. For
        ''' example "\nROOM:101\nUSE:Office\n", where each \n is the literal two-character
        ''' separator.
        ''' </summary>
        Public Function getAttributesSqlStr(ByRef TrAct As Transaction, _
                                            ByRef AttTransColl As Collection) As String
            Dim RetStr As String = ""

            Try
                Dim AttLst As List(Of ELDATIAResultAttItem) = getAttributes(TrAct, AttTransColl)
                If Not AttLst Is Nothing AndAlso AttLst.Count > 0 Then
                    For Each AttItm As ELDATIAResultAttItem In AttLst
                        RetStr &= AttItm.getAsDbSql
                    Next
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Unbekannter Fehler bei der Ermittlung der Attributsinhalte", _
                                        "TORTERIO.ELDATIA.WelroNor.ELDATIAResultPoint.getAttributesSqlStr", ex, _
                                        TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
            End Try

            ' The separator is added even when no attribute exists, so the result is then the
            ' separator alone.
            Return EldatiaDbSep02 & RetStr
        End Function
        ''' <summary>
        ''' Tests the stored pPnt without evaluating it. Call getPosition or set Pnt first;
        ''' otherwise the origin is tested.
        ''' </summary>
        Public Function isInsidePolygon(ByRef Curve As Curve, _
                                        Tolerance As Double, _
                                        Segdist As Double, _
                                        NumberOfPasses As Integer, _
                                                 NumberOfAllowedFails As Integer) As Boolean
            Return (ELDATIAResultObj.isInsidePolygon(Curve, pPnt, Tolerance, Segdist, NumberOfPasses, NumberOfAllowedFails))
        End Function
        ''' <summary>
        ''' Same test against an area result, which uses its cached extents and sampled points.
        ''' </summary>
        Public Function isInsidePolygon(ByRef Curve As ELDATIAResultArea, _
                                        Tolerance As Double, _
                                        Segdist As Double, _
                                        NumberOfPasses As Integer, _
                                                 NumberOfAllowedFails As Integer) As Boolean
            Return (ELDATIAResultObj.isInsidePolygon(Curve, pPnt, Tolerance, Segdist, NumberOfPasses, NumberOfAllowedFails))
        End Function

    End Class
    ''' <summary>
    ''' Label result: a point result linked to the area or line it labels. pIDAttTagString selects
    ''' how setIDValue writes the ID back.
    ''' </summary>
    Public Class ELDATIAResultLabel
        Inherits ELDATIAResultPoint
        Public pAreaObj As ELDATIAResultArea
        Public pLineObj As ELDATIAResultLine
        'Insert 08.01.11'
        Public pIDAttTagString As String = ""

        Sub New(LabelObjID As ObjectId, OrigEntID As ObjectId, _
                GewerkID As Integer, ConfigID As Integer, _
                AcadDocName As String, isOnModelSpace As Boolean, _
                XRefMatrix As Matrix3d)
            MyBase.New(LabelObjID, OrigEntID, GewerkID, ConfigID, AcadDocName, isOnModelSpace, XRefMatrix)
        End Sub
        Sub New(LabelObjID As ObjectId, OrigEntID As ObjectId, AreaObj As ELDATIAResultArea, _
                GewerkID As Integer, ConfigID As Integer, _
                AcadDocName As String, isOnModelSpace As Boolean, _
                XRefMatrix As Matrix3d)
            Me.New(LabelObjID, OrigEntID, GewerkID, ConfigID, AcadDocName, isOnModelSpace, XRefMatrix)
            pAreaObj = AreaObj
        End Sub
        Public ReadOnly Property AreaObject As ELDATIAResultArea
            Get
                Return pAreaObj
            End Get
        End Property
        Public ReadOnly Property LineObject As ELDATIAResultLine
            Get
                Return pLineObj
            End Get
        End Property
        ''' <summary>
        ''' A label's ID counts only when it is linked to an area whose own ID counts. Labels linked
        ''' only to a line are not accepted here.
        ''' </summary>
        Public Overrides Function IDisOK() As Boolean
            Return (Not pIDResultValue Is Nothing AndAlso _
                     pIDResultValue.Trim <> "" AndAlso _
                     Not pAreaObj Is Nothing AndAlso _
                     pAreaObj.IDisOK)

        End Function
        'Insert 08.01.11'
        Public Function setIDValue(ByRef TrAct As Transaction, _
                                   IDValue As String, _
                                   ByRef AttTransColl As Collection) As Boolean
            ' Writes a new ID to the label entity. '<BLOCKNAME>' cannot be written and only logs.
            ' '<TEXTINHALT>' sets the text, and any other value is taken as an attribute tag and
            ' written through the translation helper. After a write, the linked area takes the
            ' same ID only when this label is its only label. An empty tag or any exception logs
            ' and returns False.
            Dim RetVal As Boolean = False
            If pIDAttTagString.Length > 0 Then
                Try
                    Select Case pIDAttTagString
                        Case "<BLOCKNAME>"
                            TORTERIOMessaging.MessageAdd("Kann ID-Wert (Blockname) nicht schreiben (Label-Handle=&h" & Hex(pEldatiaEntID.Handle.Value) & ")", _
                                                    "TORTERIO.ELDATIA.WelroNor.ELDATIAResultLabel.setIDValue", Nothing, _
                                                    TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
                        Case "<TEXTINHALT>"
                            CType(TORTERIOAcTools.getObjectByObjectID(TrAct, pEldatiaEntID, OpenMode.ForWrite), DBText).TextString = IDValue
                            Me.pIDResultValue = IDValue
                            If Not Me.pAreaObj Is Nothing AndAlso _
                               Not Me.pAreaObj.pLabelObjs Is Nothing AndAlso _
                               Me.pAreaObj.pLabelObjs.Count = 1 Then
                                Me.pAreaObj.pIDResultValue = IDValue
                            End If
                            RetVal = True
                        Case Else 'Attributtext/-bezeichnung
                            Dim BlRef As BlockReference = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, pEldatiaEntID, OpenMode.ForWrite), BlockReference)
                            ELDATIAResultObj.setTranslatedAttValue(TrAct, BlRef, pIDAttTagString, IDValue, AttTransColl)
                            Me.pIDResultValue = IDValue
                            If Not Me.pAreaObj Is Nothing AndAlso _
                               Not Me.pAreaObj.pLabelObjs Is Nothing AndAlso _
                               Me.pAreaObj.pLabelObjs.Count = 1 Then
                                Me.pAreaObj.pIDResultValue = IDValue
                            End If
                            RetVal = True
                    End Select
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Unbekannter Fehler: Kann ID-Wert nicht schreiben (Label-Handle=&h" & Hex(pEldatiaEntID.Handle.Value) & ")", _
                                            "TORTERIO.ELDATIA.WelroNor.ELDATIAResultLabel.setIDValue", ex, _
                                            TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
                End Try
            Else
                TORTERIOMessaging.MessageAdd("Kann ID-Wert nicht schreiben (Label-Handle=&h" & Hex(pEldatiaEntID.Handle.Value) & ")", _
                                        "TORTERIO.ELDATIA.WelroNor.ELDATIAResultLabel.setIDValue", Nothing, _
                                        TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
            End If
            Return RetVal
        End Function
    End Class
    ''' <summary>
    ''' One attribute name/value pair prepared for the database string built by getAsDbSql.
    ''' </summary>
    Public Class ELDATIAResultAttItem
        Public pNameOrig As String = ""
        Public pNameTranslated As String = ""
        Public pValue As String = ""
        Public pPosition As Point3d
        Public pAlignmentPoint As Point3d?

        Public Sub New(Name As String, Value As String)
            ' ":" is EldatiaDbSep01, the name/value separator in getAsDbSql, so it is replaced in
            ' names, and names are upper-cased.
            Name = Name.Replace(":", "_").ToUpper
            pNameOrig = Name
            pNameTranslated = Name
            pValue = Value
        End Sub

        ''' <summary>
        ''' Without a block name or translations, the name is kept unchanged and single quotes are
        ''' removed from the value. Otherwise the lookup key is built from the block name and the
        ''' raw tag passed in; parameters are ByVal, so the ':' replacement in the chained
        ''' constructor does not reach it. A hit takes the item's new tag. Example: key 'LEU:RAUM'
        ''' with new tag 'ROOM' turns an attribute 'Raum' on block 'Leu' into 'ROOM'.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal Value As String, BlockName As String, ByRef AttTransColl As Collection, position As Point3d)
            MyClass.New(Name, Value)
            Me.pPosition = position
            If BlockName Is Nothing OrElse _
               BlockName.Trim.Length = 0 OrElse _
               AttTransColl Is Nothing OrElse _
               AttTransColl.Count = 0 Then
                pNameTranslated = pNameOrig
                pValue = Value.Replace("'", "")
            Else
                Dim TestStr As String = ELDATIAAttTranslateItem.getSearchKey(BlockName, Name)
                If AttTransColl.Contains(TestStr) Then
                    Dim ATI As ELDATIAAttTranslateItem = TryCast(AttTransColl.Item(TestStr), ELDATIAAttTranslateItem)
                    pNameTranslated = ATI.TagStrNew
                Else
                    pNameTranslated = pNameOrig
                End If
            End If
        End Sub

        Public Sub New(ByVal Name As String, ByVal Value As String, BlockName As String, ByRef AttTransColl As Collection, position As Point3d, alignmentPoint As Point3d)
            MyClass.New(Name, Value, BlockName, AttTransColl, position)
            Me.pAlignmentPoint = alignmentPoint
        End Sub

        ''' <summary>
        ''' Emits 'NAME:value\n' with the literal two-character separator, and with single quotes
        ''' stripped from the value, so "O'Neil" becomes 'ONeil'.
        ''' </summary>
        Public Function getAsDbSql() As String
            Return Me.pNameTranslated & WelroNor.EldatiaDbSep01 & pValue.Replace("'", "") & EldatiaDbSep02
        End Function
    End Class
    ''' <summary>
    ''' Result for a source that produced no geometry. Because IDisOK returns False, it never takes
    ''' part in duplicate checks.
    ''' </summary>
    Public Class ELDATIAResultErrorObj
        Inherits ELDATIAResultObj
        Private pErrDescription As String
        Sub New(OrigEntID As ObjectId, _
                GewerkID As Integer, _
                ConfigID As Integer, _
                AcadDocName As String, _
                isOnModelSpace As Boolean, _
                XRefMatrix As Matrix3d)
            ' The source id is passed for both ids, so pEldatiaEntID also refers to the source.
            ' MarkErrWithBlock and getExtents therefore work on the source entity.
            MyBase.New(OrigEntID, OrigEntID, GewerkID, ConfigID, AcadDocName, isOnModelSpace, XRefMatrix)
        End Sub
        Public Overrides Function IDisOK() As Boolean
            Return False
        End Function
    End Class

#End Region

#Region " Classes to help with attributive value traslation and selection filters "

    ''' <summary>
    ''' Selection parameters copied from a Gewerk item at construction; later changes to the item do
    ''' not reach the filter.
    ''' </summary>
    Public Class ELDATIASelectFilter
        Public pGeomType As Integer? = 0
        Public pGeomLayerNames As String = ""
        Public pGeomObjectName As String = ""
        Public pLabelLayerNames As String = ""
        Public pLabelObjectName As String = ""
        Public pIDVar As String = ""
        Public pIDVar_HID As String = ""
        Public LoadXRefElements As Boolean = False
        Public Include_Layout As Boolean = False
        Public CheckGeometryTypes As Boolean = False

        Sub New(ByRef GewerkItem As ELDATIAGewerkItem)
            With Me
                .pGeomType = GewerkItem.GewerkType
                ' Layer lists switch from ';' to ',' separators, so 'E1;E2' becomes 'E1,E2'.
                .pGeomLayerNames = GewerkItem.ImportGeomLayerNames.Replace(";", ",")
                .pGeomObjectName = GewerkItem.ImportGeomObjectName
                .pLabelLayerNames = GewerkItem.ImportLabelLayerNames.Replace(";", ",")
                .pLabelObjectName = GewerkItem.ImportLabelObjectName
                .pIDVar = GewerkItem.ImportIDVar
                .pIDVar_HID = GewerkItem.ImportIDVar_HID
                .Include_Layout = GewerkItem.include_Layout
                .CheckGeometryTypes = GewerkItem.CheckGeometryType
            End With

        End Sub
        ''' <summary>
        ''' Selects source geometry ids by the configured layers and entity types. A missing
        ''' document, type, layer list or type name is each logged, and Nothing is returned. Nothing
        ''' is also returned when the selection is empty, so callers must test for it.
        ''' </summary>
        Public Function getOrigGeomObjects(ByRef AcadDoc As Bricscad.ApplicationServices.Document) As ObjectId()
            Dim RetObjs() As ObjectId = Nothing
            'Zunächst die ELDATIA-Punkte bearbeiten
            If Not AcadDoc Is Nothing AndAlso _
               pGeomType > 0 AndAlso _
               pGeomLayerNames.Length > 0 AndAlso _
               pGeomObjectName.Length > 0 Then
                '==> Hier auch die ELDATIA-Selektionsfilter initialisieren
                'Die Punkte in der aktuellen KonfigurationsEinstellung
                Dim ObjTypStr As String = Join(splitEldatiaGeomTypes(pGeomObjectName), ",")
                Dim SelSet As Bricscad.EditorInput.SelectionSet = Nothing
                ' The double negation reduces to this: Include_Layout is set, or the layer list
                ' contains 'PLHY', 'PLHN', 'PLKO' or 'UEBE' anywhere. Those cases call the
                ' selection helper with False as the fourth argument and ignore
                ' CheckGeometryTypes. All other cases pass True and, with CheckGeometryTypes set,
                ' select every entity type ('*').
                If Not (Not Include_Layout AndAlso _
                        Not pGeomLayerNames Like "*PLHY*" AndAlso _
                        Not pGeomLayerNames Like "*PLHN*" AndAlso _
                        Not pGeomLayerNames Like "*PLKO*") OrElse _
                    pGeomLayerNames Like "*UEBE*" Then
                    SelSet = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, _
                                                                                                  ObjTypStr, _
                                                                                                  pGeomLayerNames, _
                                                                                                  False, _
                                                                                                  False, _
                                                                                                  "")
                Else
                    If CheckGeometryTypes Then
                        'hier wurden alle typen zugelassen
                        'anstatt nach dem Gewerk
                        SelSet = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, _
                                                                                                   "*", _
                                                                                                   pGeomLayerNames, _
                                                                                                   True, _
                                                                                                   False, _
                                                                                                   "")
                    Else
                        SelSet = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, _
                                                                                                  ObjTypStr, _
                                                                                                  pGeomLayerNames, _
                                                                                                  True, _
                                                                                                  False, _
                                                                                                  "")
                    End If
                End If
                If Not SelSet Is Nothing AndAlso SelSet.Count > 0 Then
                    RetObjs = SelSet.GetObjectIds
                End If
            Else
                If AcadDoc Is Nothing Then TORTERIOMessaging.MessageAdd( _
                  "Selektionsfilteraufruf ohne ausreichende Argumente (AcadDoc nicht übergeben)", _
                  "TORTERIO.ELDATIA.ELDATIAGeomLib.ELDATIASelectFilter.getOrigGeomObjects", _
                  Nothing, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
                If pGeomType < 1 Then TORTERIOMessaging.MessageAdd( _
                    "Selektionsfilteraufruf ohne ausreichende Argumente " & _
                         "(Objekttyp '" & pGeomType.ToString & "' nicht gültig)", _
                         "TORTERIO.ELDATIA.ELDATIAGeomLib.ELDATIASelectFilter.getOrigGeomObjects", _
                         Nothing, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
                If pGeomLayerNames.Length = 0 Then TORTERIOMessaging.MessageAdd( _
                             "Selektionsfilteraufruf ohne ausreichende Argumente " & _
                             "(keine ObjektLayerNamen)", _
                             "TORTERIO.ELDATIA.ELDATIAGeomLib.ELDATIASelectFilter.getOrigGeomObjects", _
                             Nothing, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
                If pGeomObjectName.Length = 0 Then TORTERIOMessaging.MessageAdd( _
                             "Selektionsfilteraufruf ohne ausreichende Argumente " & _
                             "(kein ObjektTyp)", _
                             "TORTERIO.ELDATIA.ELDATIAGeomLib.ELDATIASelectFilter.getOrigGeomObjects", _
                             Nothing, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
            End If
            Return RetObjs
        End Function
        ''' <summary>
        ''' Selects label ids for line and area Gewerke only. A label layer list of exactly '*'
        ''' reuses the geometry layers, and CheckGeometryTypes widens the type filter to every type.
        ''' When the arguments are insufficient, only a missing document is logged, and Nothing is
        ''' returned.
        ''' </summary>
        Public Function getOrigLabelObjects(ByRef AcadDoc As Bricscad.ApplicationServices.Document) As ObjectId()
            Dim RetObjs() As ObjectId = Nothing
            If Not AcadDoc Is Nothing AndAlso _
                      (pGeomType = 3 OrElse _
                       pGeomType = 2) AndAlso _
               pLabelLayerNames.Length > 0 AndAlso _
               pLabelObjectName.Length > 0 Then
                Dim ObjLayerStr As String = pLabelLayerNames
                If ObjLayerStr = "*" Then ObjLayerStr = pGeomLayerNames
                '==> Punkte werden anhand der Punktlayer ermittelt
                'Die Punkte in der aktuellen KonfigurationsEinstellung
                Dim ObjTypStr As String = Join(splitEldatiaLabelTypes(pLabelObjectName), ",")
                Dim SelSet As Bricscad.EditorInput.SelectionSet = Nothing
                If CheckGeometryTypes Then
                    SelSet = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, _
                                                                     "*", _
                                                                     ObjLayerStr, _
                                                                     True, _
                                                                     False, _
                                                                     "")
                Else
                    SelSet = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, _
                                                                     ObjTypStr, _
                                                                     ObjLayerStr, _
                                                                     True, _
                                                                     False, _
                                                                     "")

                End If
                If Not SelSet Is Nothing AndAlso pLabelObjectName.ToUpper = "ARCH_BLOCK" Then
                End If
                If Not SelSet Is Nothing AndAlso SelSet.Count > 0 Then
                    RetObjs = SelSet.GetObjectIds
                End If
            Else
                If AcadDoc Is Nothing Then TORTERIOMessaging.MessageAdd( _
                  "Label-Selektionsfilteraufruf ohne ausreichende Argumente (AcadDoc nicht übergeben)", _
                  "TORTERIO.ELDATIA.ELDATIAGeomLib.ELDATIASelectFilter.getOrigLabelObjects", _
                  Nothing, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
                If pGeomType <> 3 Then
                    'Bei Flächen kann eine Übernahme beispielsweise nur über Beschriften erfolgen
                    'bei der nur ein Punkt für die Beschriftung verwendet wird
                    '==> es wird hier kein Fehler dokumentiert
                    RetObjs = Nothing
                End If
            End If
            Return RetObjs
        End Function
        ''' <summary>
        ''' returns an array of corresponding AutoCAD Entity Types(de) of the provided ELDATIA Geometry Type (en)
        ''' </summary>
        ''' <param name="ELDATIAGeomType"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function splitEldatiaGeomTypes(ELDATIAGeomType As String) As String()
            Dim RetArr(-1) As String
            Dim TypStr As String = ELDATIAGeomType.Trim.ToUpper
            If TypStr.Length > 0 Then
                Select Case TypStr
                        '==> ELDATIA-Geometrientyp UEBERNAHME:Objekttyp = Label
                        'Fall 1; Label = ATTTEXT :: kann nur ein TEXT sein, was aber kein Block-Attribut (TEXT) sein kann
                        'Fall 2; Label = blockname or -attname = BLOCK
                        'Die Übernahme von Flächeninhalten als eigene Klasse bzw. Par
                    Case "BEMTXT"
                        ReDim RetArr(0)
                        RetArr(0) = "DIMENSION"
                        '==> ELDATIA-Geometrientyp UEBERNAHME:Objekttyp = Block
                    Case "BLOCK"
                        ReDim RetArr(0)
                        RetArr(0) = "INSERT"
                        '==> ELDATIA-Geometrientyp UEBERNAHME:Objekttyp = Fläche, Linie, Punkt
                    Case "HATCH"
                        ReDim RetArr(0)
                        RetArr(0) = "HATCH"

                    Case "LAPC" '<= Fläche aus Polylinie (2/3D), Rechteck (unterschiedale Umsetzung in Profil- erstellung)
                        'Line = closed simple Polyline
                        ReDim RetArr(4)
                        RetArr(0) = "LINE"
                        RetArr(1) = "ARC"
                        RetArr(2) = "POLYLINE"
                        RetArr(3) = "LWPOLYLINE"
                        RetArr(4) = "CIRCLE"
                    Case "LAPCB"
                        ReDim RetArr(5)
                        RetArr(0) = "LINE"
                        RetArr(1) = "ARC"
                        RetArr(2) = "POLYLINE"
                        RetArr(3) = "LWPOLYLINE"
                        RetArr(4) = "CIRCLE"
                        RetArr(5) = "INSERT"
                    Case "LAPCBD"
                        ReDim RetArr(6)
                        RetArr(0) = "LINE"
                        RetArr(1) = "ARC"
                        RetArr(2) = "POLYLINE"
                        RetArr(3) = "LWPOLYLINE"
                        RetArr(4) = "CIRCLE"
                        RetArr(5) = "INSERT"
                        RetArr(6) = "DIMENSION"
                    Case "LAPCBH"
                        ReDim RetArr(6)
                        RetArr(0) = "LINE"
                        RetArr(1) = "ARC"
                        RetArr(2) = "POLYLINE"
                        RetArr(3) = "LWPOLYLINE"
                        RetArr(4) = "CIRCLE"
                        RetArr(5) = "INSERT"
                        RetArr(6) = "HATCH"
                    Case "LINE"
                        ReDim RetArr(0)
                        RetArr(0) = "LINE"
                    Case "LWPOLY", _
                         "POLY"
                        ReDim RetArr(2)
                        RetArr(0) = "LINE"
                        RetArr(1) = "POLYLINE"
                        RetArr(2) = "LWPOLYLINE"
                    Case "TEXT"
                        ReDim RetArr(0)
                        RetArr(0) = "TEXT"
                    Case "SHAPE"
                        ReDim RetArr(0)
                        RetArr(0) = "SHAPE"
                    Case "ARCH_SPACE"
                        ReDim RetArr(0)
                        RetArr(0) = "AEC_SPACE"
                    Case "ARCH_DOOR"
                        ReDim RetArr(0)
                        RetArr(0) = "AEC_DOOR"
                End Select
            End If
            If RetArr.GetUpperBound(0) < 0 Then TORTERIOMessaging.MessageAdd("Ungültige ELDATIA-Geometrietypangabe '" & ELDATIAGeomType & "'", "TORTERIO.ELDATIA.ELDATIAGeomLib.ELDATIASelectFilter.splitEldatiaGeomTypes", Nothing, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
            Return RetArr
        End Function
        ''' <summary>
        ''' Same mapping for label types. Both block variants select 'INSERT' and text content
        ''' selects 'TEXT'; any other word gives an empty array and a message.
        ''' </summary>
        Private Shared Function splitEldatiaLabelTypes(ELDATIALabelType As String) As String()
            Dim RetArr(-1) As String
            Dim TypStr As String = ELDATIALabelType.Trim.ToUpper
            If TypStr.Length > 0 Then
                Select Case TypStr
                    Case "BLOCK-ATTRIBUTNAME"
                        ReDim RetArr(0)
                        RetArr(0) = "INSERT"
                    Case "BLOCKNAME"
                        ReDim RetArr(0)
                        RetArr(0) = "INSERT"
                    Case "TEXTINHALT"
                        ReDim RetArr(0)
                        RetArr(0) = "TEXT"
                    Case "ARCH_BLOCK"
                        ReDim RetArr(0)
                        RetArr(0) = "AEC_MVBLOCK_REF"
                End Select
            End If
            If RetArr.GetUpperBound(0) < 0 Then TORTERIOMessaging.MessageAdd("Ungültige ELDATIA-Geometrietypangabe '" & ELDATIALabelType & "'", "TORTERIO.ELDATIA.ELDATIAGeomLib.ELDATIASelectFilter.splitEldatiaLabelTypes", Nothing, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
            Return RetArr
        End Function

    End Class

    ''' <summary>
    ''' Class to translate old attribute tags to new AutoCAD Block attribute tags
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ELDATIAAttTranslateItem
        ''' <summary>
        ''' Maps one block's old attribute tag to a new tag. The constructor trims all three values,
        ''' and the lookups in this file compare them ignoring case.
        ''' </summary>
        Public BlName As String = ""
        Public TagStrOld As String = ""
        Public TagStrNew As String = ""

        ''' <summary>
        ''' Standard constructor using 3 params
        ''' </summary>
        ''' <param name="BlockName"></param>
        ''' <param name="StrOld"></param>
        ''' <param name="StrNew"></param>
        ''' <remarks></remarks>
        Sub New(BlockName As String, StrOld As String, StrNew As String)
            BlName = BlockName.Trim
            TagStrOld = StrOld.Trim
            TagStrNew = StrNew.Trim
        End Sub
        ''' <summary>
        ''' Collection key of this item, built from the block name and the old tag, so 'Leu' and
        ''' 'Raum' give 'LEU:RAUM'. ELDATIAResultAttItem looks items up by this key.
        ''' </summary>
        Public Function Key() As String
            Return getSearchKey(BlName, TagStrOld)
        End Function
        ''' <summary>
        ''' Upper-cases both parts and joins them with ':', the same separator used between
        ''' attribute names and values.
        ''' </summary>
        Public Shared Function getSearchKey(BlockName As String, AttTagString As String) As String
            Return BlockName.ToUpper & EldatiaDbSep01 & AttTagString.ToUpper
        End Function
    End Class

#End Region

End Class
End Namespace
