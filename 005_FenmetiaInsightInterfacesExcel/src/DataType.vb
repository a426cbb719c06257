''' <summary>
''' The data type of a parameter, column or function result. Default, Undefined, Unknown and Empty
''' all mean the type is not set yet. The lower-case and prefixed names are the same values under
''' the names older callers use.
''' </summary>
Public Enum DataType
    [Default] = 0
    Undefined = 1
    Unknown = 2
    Empty = 3
    Any = 4
    [Variant] = 5
    [String] = 6
    Text = 7
    TextContains = 8
    AlphaNumeric = 9
    Number = 10
    Numeric = 11
    [Integer] = 12
    Whole = 13
    [Double] = 14
    [Decimal] = 15
    Currency = 16
    [Date] = 17
    DateTime = 18
    Time = 19
    [Boolean] = 20
    SingleValue = 21
    Range = 22
    Array = 23
    Query = 24
    TableType = 25
    ADODBConnection = 26
    InputValue = 27
    EntityValue = 28
    Json = 29
    [Object] = 30

    BOOL = [Boolean]
    DateType = [Date]
    DateTimeType = DateTime
    da_String = [String]
    dtFromValue = [Default]
    dtDateTime = DateTime
    dt_nothing = Empty
    dt_string = [String]
    dt_number = Number
    dt_date = [Date]
    dt_boolean = [Boolean]
    xlVariant = [Variant]
    xlText = Text
    xlNumber = Number
    xlCurrency = Currency
    xlDateTime = DateTime
    xlDuration = Time
    xlBoolean = [Boolean]
End Enum
