''' <summary>
''' The destinations a link is reported under; each has the number of DMVBLibB's destination
''' constant (dmDest...) of the same kind.
''' </summary>
Public Enum dmReportDestType
    dmReportDestPicture = DMVBLibB.mConst.dmDestDMShape
    dmReportDestXL = DMVBLibB.mConst.dmDestEmbXLS
    dmReportDestXLC = DMVBLibB.mConst.dmDestEmbXLC
    dmReportDestMSGraph = DMVBLibB.mConst.dmDestMSGraph
    dmReportDestText = DMVBLibB.mConst.dmDestText
    dmReportDestTable = DMVBLibB.mConst.dmDestPowerPointTable
End Enum
