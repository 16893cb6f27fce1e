' Holds two plain data classes for layout export. TORTERIOLayoutBewert pairs a layout name with an
' integer and a dwf name. TORTERIODrawingKonfig gathers export and FMS settings as strings, filled
' in one pass by AddBlk from the attributes of a drawing block reference. Both classes only store
' values; they do no parsing or checking.
Namespace ELDATIA

    ''' <summary>
    ''' Bewertung von Layouts bei der Erstellung von PDF's
    ''' </summary>
    Public Class TORTERIOLayoutBewert
        Public LayoutName As String

        Public Val As Integer
        Public dwfName As String

        ''' <summary>
        ''' Copies the three arguments into the public fields as given, with no validation, so
        ''' Nothing or empty names are stored unchanged.
        ''' </summary>
        Public Sub New(ByVal tlayoutname As String, ByVal tVal As Integer, ByVal tdwfname As String)
            LayoutName = tlayoutname
            Val = tVal
            dwfName = tdwfname
        End Sub

    End Class
    ''' <summary>
    ''' Konfiguration des Layouts in der Zeichnung aus Tabelle "konfig.bok.context.cfg_NormLayoutKonfig"
    ''' 
    ''' verwendet beim Layoutexport
    ''' </summary>
    Public Class TORTERIODrawingKonfig
        ''' <summary>
        ''' The first five fields start as empty strings, but XRef2XML through FMSORGNAME start as
        ''' Nothing. Code that reads them before AddBlk runs must handle both cases.
        ''' </summary>
        Public DoDbExport As String = ""
        Public DoELDATIAViewExport As String = ""
        Public ExportSubfolder As String = ""
        Public ExportPlotter As String = ""
        Public ExportPapername As String = ""
        Public XRef2XML As String
        Public XRef2DB As String
        Public CFGID As String
        Public CFGUebernahmeIDs As String
        Public FMSAnlegen As String
        Public FMSLiegID As String
        Public FMSLiegName As String
        Public FMSOBJID As String
        Public FMSOBJName As String
        Public FMSPlanname As String
        Public FMSPlannameID As String
        Public FMSPlanArt As String
        Public FMSPFAD As String
        Public FMSORGNAME As String

        ''' <summary>
        ''' Fills every field by looking up an attribute tag on blk through BlockRefGetAttValue,
        ''' passing the caller's transaction ta to each lookup. Most tags match their field names,
        ''' but DoDbExport reads "DBExport" and DoELDATIAViewExport reads "ELDATIAViewExport", so
        ''' renaming a field must not change its tag string. Calling AddBlk again overwrites every
        ''' field with the values from the new block.
        ''' </summary>
        Public Sub AddBlk(ByVal ta As Teigha.DatabaseServices.Transaction, blk As Teigha.DatabaseServices.BlockReference)

            DoDbExport = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "DBExport")
            DoELDATIAViewExport = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "ELDATIAViewExport")
            ExportSubfolder = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "ExportSubfolder")
            ExportPlotter = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "ExportPlotter")
            ExportPapername = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "ExportPapername")
            CFGID = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "CFGID")
            CFGUebernahmeIDs = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "CFGUebernahmeIDs")
            XRef2XML = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "XRef2XML")
            XRef2DB = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "XRef2DB")
            FMSAnlegen = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "FMSAnlegen")

            ' The FMS group reads nine tags. They are independent of one another, so the order of
            ' the reads does not matter.
            FMSLiegID = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "FMSLiegID")
            FMSLiegName = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "FMSLiegName")
            FMSOBJID = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "FMSOBJID")
            FMSOBJName = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "FMSOBJName")
            FMSPlanname = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "FMSPlanname")
            FMSPlannameID = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "FMSPlannameID")
            FMSPlanArt = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "FMSPlanArt")
            FMSPFAD = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "FMSPFAD")
            FMSORGNAME = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "FMSORGNAME")

        End Sub
    End Class
End Namespace
