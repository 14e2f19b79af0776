''' <summary>
''' How the current document was opened: from an XML file, or as a new document for data entry.
''' </summary>
Friend Enum TalteNexOpenState As Integer
    none = 0
    openXml = 1
    dataEntry = 2
End Enum
