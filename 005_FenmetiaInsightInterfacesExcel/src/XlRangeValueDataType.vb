''' <summary>
''' Values run from 10 to 12, so an unset field, which is 0, matches no member.
''' </summary>
Public Enum XlRangeValueDataType
    ''' <summary>
    ''' Values are stored in the range collection.
    ''' </summary>
    xlRangeValueDefault = 10
    ''' <summary>
    ''' Values are stored in an XML file format used for importing into a list.
    ''' </summary>
    xlRangeValueMSPersistXML = 12
    ''' <summary>
    ''' Values are stored in the spreadsheet XML file format.
    ''' </summary>
    xlRangeValueXMLSpreadsheet = 11
End Enum
