' Builds the catalog of journal mapping types: one header type and three line types that hang
' under it by parent name. All four are rebuilt from literals on every GetAll call. The header
' always comes first, followed by the single-line, table and pivot-table line types. The three
' line types share one target type string and the same twelve column names. They differ in mapping
' kind, in the reference type used for account, class, department, location and employee, and in
' whether amounts are typed as Double or String. Whether the header gets a leading subsidiary
' column is decided by RegistryManager when the header is built.
Imports Fenmetia.Insight.Configuration

''' <summary>
''' Holds no state. Every result comes from literals plus one RegistryManager check, so two calls
''' give equal but separate lists.
''' </summary>
Public Class MappingTypeRepository
    Implements IMappingTypeRepository

    ''' <summary>
    ''' Callers get four types in a fixed order: journalheader, journalline, journallinetable and
    ''' journallinepivottable. Each of the last three names journalheader as its ParentName, so the
    ''' parent appears before its children in the list. The single-line type sets no MappingKind.
    ''' The table and pivot types set MappingKind.Table and MappingKind.PivotTable, and their
    ''' MenuName tells them apart even though both show "Journal Lines" as DisplayName. In the
    ''' single-line type, tax amount and the three amount columns are Double. In the table and pivot
    ''' types the same columns are String and the reference columns use TableMappingReference.
    ''' </summary>
    Public Function GetAll() As IEnumerable(Of MappingType) Implements IMappingTypeRepository.GetAll
        ' A fresh list on every call means callers can add or remove entries without affecting
        ' later results.
        Dim mappingTypes As New List(Of MappingType)

        'Create Journal Header MappingType
        mappingTypes.Add(CreateJournalHeader())

        'Create Journal Lines MappingType
        mappingTypes.Add(New MappingType With {
                            .Name = "journalline",
                            .DisplayName = "Journal Line",
                            .MenuName = .DisplayName,
                            .ParentName = "journalheader",
                            .Type = "Fenmetia.Insight.NetSuite.JournalLine, Insight.NetSuite",
                            .Columns = {
                                New EntityColumn With {.Name = "account", .DisplayName = "Account", .Category = "Mapping", .Description = "A general ledger account full name.", .DataType = GetType(MappingReference), .ReadOnly = False},
                                New EntityColumn With {.Name = "class", .DisplayName = "Class", .Category = "Mapping", .Description = "A fully qualified class name.", .DataType = GetType(MappingReference), .ReadOnly = False},
                                New EntityColumn With {.Name = "department", .DisplayName = "Department", .Category = "Mapping", .Description = "A fully qualified department name.", .DataType = GetType(MappingReference), .ReadOnly = False},
                                New EntityColumn With {.Name = "location", .DisplayName = "Location", .Category = "Mapping", .Description = "A fully qualified location name.", .DataType = GetType(MappingReference), .ReadOnly = False},
                                New EntityColumn With {.Name = "employee", .DisplayName = "Employee", .Category = "Mapping", .Description = "An employee's name.", .DataType = GetType(MappingReference), .ReadOnly = False},
                                New EntityColumn With {.Name = "memo", .DisplayName = "Memo", .Category = "Mapping", .Description = "", .DataType = GetType(String), .ReadOnly = False},
                                New EntityColumn With {.Name = "taxcode", .DisplayName = "Tax Code", .Category = "Mapping", .Description = "A tax code name. When providing a tax code please ensure a Tax Amount is also provided.", .DataType = GetType(String), .ReadOnly = False},
                                New EntityColumn With {.Name = "taxaccount", .DisplayName = "Tax Account", .Category = "Mapping", .Description = "A tax account name.", .DataType = GetType(String), .ReadOnly = False},
                                New EntityColumn With {.Name = "taxamount", .DisplayName = "Tax Amount", .Category = "Mapping", .Description = "The line tax amount. When providing a tax amount please ensure a Tax Code is also provided.", .DataType = GetType(Double), .ReadOnly = False},
                                New EntityColumn With {.Name = "debit", .DisplayName = "Amount (Debit)", .Category = "Mapping", .Description = "The line amount of the debit.", .DataType = GetType(Double), .ReadOnly = False},
                                New EntityColumn With {.Name = "credit", .DisplayName = "Amount (Credit)", .Category = "Mapping", .Description = "The line amount of the credit.", .DataType = GetType(Double), .ReadOnly = False},
                                New EntityColumn With {.Name = "value", .DisplayName = "Amount (+/-)", .Category = "Mapping", .Description = "The line amount of the debit or credit. Please ensure credits are entered as a negative.", .DataType = GetType(Double), .ReadOnly = False}
                            }.ToList()
                            })

        'Create Journal Lines Table MappingType
        mappingTypes.Add(New MappingType With {
                            .Name = "journallinetable",
                            .DisplayName = "Journal Lines",
                            .MenuName = "Journal Lines (Table)",
                            .ParentName = "journalheader",
                            .Type = "Fenmetia.Insight.NetSuite.JournalLine, Insight.NetSuite",
                            .MappingKind = MappingKind.Table,
                            .Columns = {
                                New EntityColumn With {.Name = "account", .DisplayName = "Account", .Category = "Mapping", .Description = "A general ledger account full name.", .DataType = GetType(TableMappingReference), .ReadOnly = False},
                                New EntityColumn With {.Name = "class", .DisplayName = "Class", .Category = "Mapping", .Description = "A fully qualified class name.", .DataType = GetType(TableMappingReference), .ReadOnly = False},
                                New EntityColumn With {.Name = "department", .DisplayName = "Department", .Category = "Mapping", .Description = "A fully qualified department name.", .DataType = GetType(TableMappingReference), .ReadOnly = False},
                                New EntityColumn With {.Name = "location", .DisplayName = "Location", .Category = "Mapping", .Description = "A fully qualified location name.", .DataType = GetType(TableMappingReference), .ReadOnly = False},
                                New EntityColumn With {.Name = "employee", .DisplayName = "Employee", .Category = "Mapping", .Description = "An employee's name.", .DataType = GetType(TableMappingReference), .ReadOnly = False},
                                New EntityColumn With {.Name = "memo", .DisplayName = "Memo", .Category = "Mapping", .Description = "", .DataType = GetType(String), .ReadOnly = False},
                                New EntityColumn With {.Name = "taxcode", .DisplayName = "Tax Code", .Category = "Mapping", .Description = "", .DataType = GetType(String), .ReadOnly = False},
                                New EntityColumn With {.Name = "taxaccount", .DisplayName = "Tax Account", .Category = "Mapping", .Description = "", .DataType = GetType(String), .ReadOnly = False},
                                New EntityColumn With {.Name = "taxamount", .DisplayName = "Tax Amount", .Category = "Mapping", .Description = "The line tax amount. When providing a tax amount please ensure a Tax Code is also provided.", .DataType = GetType(String), .ReadOnly = False},
                                New EntityColumn With {.Name = "debit", .DisplayName = "Amount (Debit)", .Category = "Mapping", .Description = "The line amount of the debit.", .DataType = GetType(String), .ReadOnly = False},
                                New EntityColumn With {.Name = "credit", .DisplayName = "Amount (Credit)", .Category = "Mapping", .Description = "The line amount of the credit.", .DataType = GetType(String), .ReadOnly = False},
                                New EntityColumn With {.Name = "value", .DisplayName = "Amount (+/-)", .Category = "Mapping", .Description = "The line amount of the debit or credit. Please ensure credits are entered as a negative.", .DataType = GetType(String), .ReadOnly = False}
                            }.ToList()
                            })

        'Create Journal Lines PivotTable MappingType
        mappingTypes.Add(New MappingType With {
                            .Name = "journallinepivottable",
                            .DisplayName = "Journal Lines",
                            .MenuName = "Journal Lines (Pivot Table)",
                            .ParentName = "journalheader",
                            .Type = "Fenmetia.Insight.NetSuite.JournalLine, Insight.NetSuite",
                            .MappingKind = MappingKind.PivotTable,
                            .Columns = {
                                New EntityColumn With {.Name = "account", .DisplayName = "Account", .Category = "Mapping", .Description = "A general ledger account full name.", .DataType = GetType(TableMappingReference), .ReadOnly = False},
                                New EntityColumn With {.Name = "class", .DisplayName = "Class", .Category = "Mapping", .Description = "A fully qualified class name.", .DataType = GetType(TableMappingReference), .ReadOnly = False},
                                New EntityColumn With {.Name = "department", .DisplayName = "Department", .Category = "Mapping", .Description = "A fully qualified department name.", .DataType = GetType(TableMappingReference), .ReadOnly = False},
                                New EntityColumn With {.Name = "location", .DisplayName = "Location", .Category = "Mapping", .Description = "A fully qualified location name.", .DataType = GetType(TableMappingReference), .ReadOnly = False},
                                New EntityColumn With {.Name = "employee", .DisplayName = "Employee", .Category = "Mapping", .Description = "An employee's name.", .DataType = GetType(TableMappingReference), .ReadOnly = False},
                                New EntityColumn With {.Name = "memo", .DisplayName = "Memo", .Category = "Mapping", .Description = "", .DataType = GetType(String), .ReadOnly = False},
                                New EntityColumn With {.Name = "taxcode", .DisplayName = "Tax Code", .Category = "Mapping", .Description = "", .DataType = GetType(String), .ReadOnly = False},
                                New EntityColumn With {.Name = "taxaccount", .DisplayName = "Tax Account", .Category = "Mapping", .Description = "", .DataType = GetType(String), .ReadOnly = False},
                                New EntityColumn With {.Name = "taxamount", .DisplayName = "Tax Amount", .Category = "Mapping", .Description = "The line tax amount. When providing a tax amount please ensure a Tax Code is also provided.", .DataType = GetType(String), .ReadOnly = False},
                                New EntityColumn With {.Name = "debit", .DisplayName = "Amount (Debit)", .Category = "Mapping", .Description = "The line amount of the debit.", .DataType = GetType(String), .ReadOnly = False},
                                New EntityColumn With {.Name = "credit", .DisplayName = "Amount (Credit)", .Category = "Mapping", .Description = "The line amount of the credit.", .DataType = GetType(String), .ReadOnly = False},
                                New EntityColumn With {.Name = "value", .DisplayName = "Amount (+/-)", .Category = "Mapping", .Description = "The line amount of the debit or credit. Please ensure credits are entered as a negative.", .DataType = GetType(String), .ReadOnly = False}
                            }.ToList()
                            })

        ' The result always holds four entries. Only the header's column count varies: seven
        ' columns normally, eight when the subsidiary column is added. Each line type has twelve
        ' columns. Adding a column to one line type does not change the other two, so keep the
        ' three in step if they should stay parallel.
        Return mappingTypes
    End Function

    ''' <summary>
    ''' Kept apart from GetAll because the header alone depends on account configuration. Its
    ''' MenuName copies DisplayName inside the initializer, giving "Journal".
    ''' </summary>
    Private Function CreateJournalHeader() As MappingType
        ' The array literal is turned into a List so that the subsidiary column can be inserted
        ' later. All columns are in the Mapping category except customform, which is in Options.
        ' The lines column is read-only and hidden, typed as IEnumerable rather than a mapped
        ' value. Transaction date is typed as DateTime, while reversal date is a String. Only
        ' subsidiary, added below, uses MappingReference among the header columns.
        Dim headerType As New MappingType With {
            .Name = "journalheader",
            .DisplayName = "Journal",
            .MenuName = .DisplayName,
            .Type = "Fenmetia.Insight.NetSuite.JournalHeader, Insight.NetSuite",
            .Columns = {
                New EntityColumn With {.Name = "transactiondate", .DisplayName = "Date", .Category = "Mapping", .Description = "A posting date.", .DataType = GetType(DateTime), .ReadOnly = False},
                New EntityColumn With {.Name = "entryno", .DisplayName = "Entry No", .Category = "Mapping", .Description = "An entry no.", .DataType = GetType(String), .ReadOnly = False},
                New EntityColumn With {.Name = "period", .DisplayName = "Posting Period", .Category = "Mapping", .Description = "A valid accounting period.", .DataType = GetType(String), .ReadOnly = False},
                New EntityColumn With {.Name = "memo", .DisplayName = "Memo", .Category = "Mapping", .Description = "", .DataType = GetType(String), .ReadOnly = False},
                New EntityColumn With {.Name = "reversaldate", .DisplayName = "Reversal Date", .Category = "Mapping", .Description = "", .DataType = GetType(String), .ReadOnly = False},
                New EntityColumn With {.Name = "lines", .DisplayName = "Lines", .Category = "Mapping", .Description = "", .DataType = GetType(IEnumerable), .ReadOnly = True, .Visible = False},
                New EntityColumn With {.Name = "customform", .DisplayName = "Custom Form", .Category = "Options", .Description = "A custom form ID.", .DataType = GetType(String), .ReadOnly = False}
            }.ToList()
        }

        'check if One World account; if so, insert subsidiary mapping at the start of collection
        If RegistryManager.IsOneWorld Then
            ' Inserting at index 0 moves every other column down one place. For example,
            ' transactiondate goes from index 0 to 1 and customform from 6 to 7, so anything that
            ' relies on column positions sees different indexes on a One World account. The flag
            ' is read on each call, so the header can gain or lose this column between calls.
            headerType.Columns.Insert(0, New EntityColumn With {.Name = "subsidiary", .DisplayName = "Subsidiary", .Category = "Mapping", .Description = "A fully qualified subsidiary name.", .DataType = GetType(MappingReference), .ReadOnly = False})
        End If

        ' The header is returned on its own and added to the list by GetAll, ahead of the line
        ' types that point to it.
        Return headerType
    End Function
End Class
