' Stores SheetMapping objects in an Excel workbook as worksheet-level defined names and reads them
' back. Save flattens an object's serializable fields through FormatterServices and writes one
' name per field. Each name starts with "xdifSheetMapping" plus the mapping's Id as 32 hex digits,
' and one extra name holds the type's full name. GetSheetMappings scans each worksheet's names and
' groups them by that Id, and Load creates each object uninitialized from its group and fills its
' fields. Insert and Update both go through Save, which replaces matching names, while Delete
' hands the mapping's prefix to a NameManager.
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports Fenmetia.Insight
Imports Fenmetia.Insight.Interfaces.Excel

Public Class ExcelSheetMappingRespository
    Implements ISheetMappingRespository

#Region " Private Members "

    ''' <summary>
    ''' Taken from the workbook in the constructor; Load uses it to evaluate names that refer to a
    ''' formula or constant rather than to a range.
    ''' </summary>
    Private _Application As Interfaces.Excel.IApplication          ' live connection to the Excel Application.
    Private ReadOnly _workbook As IWorkbook

    ''' <summary>
    ''' Every stored name contains this marker followed by the 32-character Id, so
    ''' GetSheetMappingsByWorksheet can find the names and group them.
    ''' </summary>
    Private Const SheetMappingPrefix As String = "xdifSheetMapping"
    ''' <summary>
    ''' Suffix of the name whose value is the mapping's type full name; Load needs this entry to
    ''' know which type to create and returns Nothing without it.
    ''' </summary>
    Private Const SheetMappingClassName As String = "_ClassName"
    Private _excelUserValueConverter As ExcelUserValueConverter

#End Region

#Region " Constructors "

    Private ReadOnly Property Application() As Interfaces.Excel.IApplication
        Get
            Return _Application
        End Get
    End Property

    ''' <summary>
    ''' A null workbook is rejected up front because every operation reads its worksheets or its
    ''' application.
    ''' </summary>
    Public Sub New(ByVal workbook As IWorkbook)
        If workbook Is Nothing Then
            Throw New ArgumentNullException("workbook")
        End If

        _workbook = workbook
        _Application = _workbook.Application
    End Sub

#End Region

#Region " Saving "

    ''' <summary>
    ''' Created on first use from whichever sheet is active at that moment, then reused for the life
    ''' of this repository even when later saves target other sheets.
    ''' </summary>
    Private ReadOnly Property ExcelUserValueConverter As ExcelUserValueConverter
        Get
            If _excelUserValueConverter Is Nothing Then
                _excelUserValueConverter = New ExcelUserValueConverter(_workbook.Application.ActiveSheet)
            End If

            Return _excelUserValueConverter
        End Get
    End Property

    ''' <summary>
    ''' Writes one value under a name on the worksheet after deleting any existing names it would
    ''' clash with. insertMode True makes an existing name an error, False makes a missing one an
    ''' error, and Nothing (as Save passes) simply replaces. format is set only for collection
    ''' elements and routes their text through ExcelUserValueConverter.
    ''' </summary>
    Private Sub SaveToName(ByVal worksheet As IWorksheet, ByVal name As String, ByVal value As Object, Optional ByVal insertMode As Boolean? = Nothing, Optional ByVal format As Boolean = False)

        ' Test if name already present.

        Dim namesCount As Integer = worksheet.Names.Count
        Dim foundName As Boolean = False
        ' Walks backwards because Delete removes the item and shifts the indexes of the items
        ' after it. For a collection, names that merely contain the base name are also cleared, so
        ' elements left over from a longer earlier collection disappear too.
        For i As Integer = namesCount - 1 To 0 Step -1
            If worksheet.Names.Item(i).Name.EndsWith(name) OrElse (TypeOf value Is ICollection AndAlso worksheet.Names.Item(i).Name.Contains(name)) Then
                If insertMode Then Throw New ArgumentException(String.Format("An element with the name {0} already exists", name), NameOf(name))
                worksheet.Names.Item(i).Delete()
                foundName = True
            End If
        Next

        If insertMode IsNot Nothing AndAlso insertMode = False AndAlso Not foundName Then Throw New ArgumentException(String.Format("Could not find name to update: {0}", name), NameOf(name))


        ' Each element gets its own name. A KeyValuePair(Of String, String), which is what a
        ' Dictionary(Of String, String) yields, is stored under name plus key. Anything else is
        ' stored under name plus its index, so base "…Map" gives "…Map0", "…Map1".
        If TypeOf value Is ICollection Then
            Dim collection As ICollection = CType(value, ICollection)

            For index As Integer = 0 To collection.Count - 1
                Dim collectionItem As Object = collection.Cast(Of Object).ElementAtOrDefault(index)
                If TypeOf collectionItem Is KeyValuePair(Of String, String) Then
                    Dim keyValuePair As KeyValuePair(Of String, String) = CType(collectionItem, KeyValuePair(Of String, String))   ' dictionary
                    SaveToName(worksheet, name & keyValuePair.Key, keyValuePair.Value, Nothing, True)
                Else
                    SaveToName(worksheet, name & CType(index, String), collectionItem, Nothing, True)
                End If
            Next

        Else
            Dim s As String
            ' Guids are written as 32 hex digits without dashes. Guid.Empty, empty strings and
            ' values that convert to an empty string write no name at all, so Load leaves those
            ' fields unset.
            If TypeOf value Is Guid Then
                Dim v As Guid = CType(value, Guid)
                If v <> Guid.Empty Then worksheet.Names.Add(name, v.ToString("N"), DataObject.ForceShowNames)

            ElseIf TypeOf value Is String Then
                s = CType(value, String)
                If Not String.IsNullOrEmpty(s) Then
                    ' Strings pass through FormatForInput as DataType.text and then through
                    ' FormatForSave, while other values go only through FormatForSave.
                    If format Then s = ExcelUserValueConverter.FormatForSave(ExcelUserValueConverter.FormatForInput(s, DataType.text))
                    worksheet.Names.Add(name, s, DataObject.ForceShowNames)
                End If

            Else
                s = Convert.ToString(value)
                If Not String.IsNullOrEmpty(s) Then
                    If format Then s = ExcelUserValueConverter.FormatForSave(s)
                    worksheet.Names.Add(name, s, DataObject.ForceShowNames)
                End If
            End If
        End If
    End Sub

    Private Function GetNamedRangeFriendlyString(ByVal value As Guid) As String
        Return value.ToString("N")
    End Function

    Private Function GetObjectPrefix(sheetMapping As SheetMapping) As String
        Return GetObjectPrefix(sheetMapping.Id)
    End Function

    Private Function GetObjectPrefix(ByVal id As Guid) As String
        Return SheetMappingPrefix & GetNamedRangeFriendlyString(id)
    End Function

    ''' <summary>
    ''' Returns the 32 characters right after the prefix, which is the length of an Id in "N" form.
    ''' A name without the prefix would make IndexOf return -1, so callers filter by the prefix
    ''' first.
    ''' </summary>
    Private Function GetObjectId(ByVal name As String) As String
        Dim startIndex As Integer = name.IndexOf(SheetMappingPrefix) + SheetMappingPrefix.Length
        Return name.Substring(startIndex, GetNamedRangeFriendlyString(Guid.Empty).Length)
    End Function

    ''' <summary>
    ''' The class-name entry is written before the fields. GetSerializableMembers and GetObjectData
    ''' return matching orders, so member i is paired with value i.
    ''' </summary>
    Public Sub Save(sheetMapping As SheetMapping)
        ' Save the entire object to the current wookbook using named ranges

        Dim members As MemberInfo() = FormatterServices.GetSerializableMembers(sheetMapping.[GetType]())
        Dim values As Object() = FormatterServices.GetObjectData(sheetMapping, members)
        Dim objectBaseName As String = GetObjectPrefix(sheetMapping)
        Dim workSheet As IWorksheet = GetWorkSheet(sheetMapping.SheetName)
        SaveToName(workSheet, objectBaseName & SheetMappingClassName, sheetMapping.GetType().FullName)

        For i As Integer = 0 To members.Count - 1
            Dim memberInfo As MemberInfo = members(i)

            Dim name As Object = GetValidMemberInfoName(memberInfo)
            Dim value As Object = values(i)
            SaveToName(workSheet, objectBaseName & name, value)
        Next
    End Sub

    ''' <summary>
    ''' Returns the first sheet whose name equals sheetName, or Nothing when none does.
    ''' </summary>
    Private Function GetWorkSheet(ByVal sheetName As String) As IWorksheet
        For Each sheet As IWorksheet In _workbook.Worksheets
            If sheet.Name = sheetName Then
                Return sheet
            End If
        Next

        Return Nothing
    End Function

#End Region

#Region " Loading "

    ''' <summary>
    ''' Rebuilds one mapping from the names that share an Id. Each entry's key is the text after
    ''' prefix plus id, so "Sheet1!xdifSheetMapping&lt;id&gt;_ClassName" gives "_ClassName". Two
    ''' names with the same suffix make ToDictionary throw.
    ''' </summary>
    Public Function Load(ByVal id As String, ByVal names As IEnumerable(Of IName)) As SheetMapping
        ' get each name and load from names
        ' create instance of that type
        ' use reflection to set properties

        Dim fullName = SheetMappingPrefix + id

        Dim dict = names.ToDictionary(
            Function(n) As String
                Dim startIndex As Integer = n.Name.IndexOf(fullName) + fullName.Length
                Return n.Name.Substring(startIndex)
            End Function,
            Function(n) As Object
                Dim refersTo = n.RefersTo

                Dim refersToRange = n.RefersToRange

                ' Allow to save dynamically named formulas as "^=\w*\[.*\]"
                Dim pattern = "^=\w*\[.*\]$"
                If System.Text.RegularExpressions.Regex.IsMatch(refersTo, pattern) Then

                    Return refersTo

                ElseIf refersToRange Is Nothing Then
                    Return Application.Evaluate(refersTo)
                Else
                    Dim address = n.RefersToRange?.Address()
                    Dim listObject = refersToRange.ListObject
                    If listObject IsNot Nothing AndAlso listObject.DataBodyRange.Address = address Then
                        Return listObject.Name
                    End If
                    Return address
                End If

            End Function)
        Dim value As Object = Nothing

        If dict.TryGetValue(SheetMappingClassName, value) Then
            ' The object is created without running any constructor or field initialisers; only
            ' fields found in the names are filled below.
            Dim obj As Object = FormatterServices.GetUninitializedObject(Type.[GetType](CType(value, String)))

            Dim members() As MemberInfo = FormatterServices.GetSerializableMembers(obj.[GetType]())
            Dim values(members.Length - 1) As Object

            For i As Integer = 0 To members.Length - 1

                Dim memberInfo As FieldInfo = CType(members(i), FieldInfo)
                Dim fieldType As Type = memberInfo.FieldType
                Dim name As Object = GetValidMemberInfoName(memberInfo)

                ' A dictionary field collects every entry whose key starts with the field name,
                ' with that name stripped to form each key as SaveToName wrote it. Its values are
                ' turned into strings.
                If memberInfo.FieldType.GetInterface("IDictionary") IsNot Nothing Then
                    Dim myDict = dict.Where(Function(n) n.Key.StartsWith(name)) _
                                    .ToDictionary(Function(n) n.Key.Substring(name.Length()),
                                                  Function(n) n.Value.ToString())
                    values(i) = myDict

                Else
                    ' Guids are parsed from their stored hex form. Any other field is converted
                    ' from the loaded value with Convert.ChangeType.
                    If dict.ContainsKey(CStr(name)) Then
                        If memberInfo.FieldType Is GetType(Guid) Then
                            values(i) = Guid.Parse(dict(CStr(name)))

                        Else
                            values(i) = Convert.ChangeType(dict(CStr(name)), fieldType)
                        End If
                    End If
                End If
            Next

            ' put all the values together.
            Dim sheetMapping As SheetMapping = CType(FormatterServices.PopulateObjectMembers(obj, members, values), SheetMapping)
            Return sheetMapping
        Else
            ' Names with no class-name entry yield Nothing, which GetSheetMappingsByWorksheet
            ' skips.
            Trace.WriteLine(String.Format("SheetMapping not found. ID: {0}", id))
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Removes any '+' from a member name so it can form part of a workbook name; Save and Load
    ''' both use it, which keeps their keys matching.
    ''' </summary>
    Private Function GetValidMemberInfoName(memberInfo As MemberInfo) As Object
        Return memberInfo.Name.Replace("+", "")
    End Function

#End Region

    ''' <summary>
    ''' The sheetName filter is matched ignoring case, and Nothing loads mappings from every
    ''' worksheet.
    ''' </summary>
    Public Function GetSheetMappings(Optional sheetName As String = Nothing) As IEnumerable(Of SheetMapping) Implements ISheetMappingRespository.GetSheetMappings

        Dim sheetMappingList As New List(Of SheetMapping)

        For Each worksheet As IWorksheet In _workbook.Worksheets

            If sheetName IsNot Nothing AndAlso Not worksheet.Name.Equals(sheetName, StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            Dim sheetMappingsByWorksheet As IEnumerable(Of SheetMapping) = GetSheetMappingsByWorksheet(worksheet)
            sheetMappingList.AddRange(sheetMappingsByWorksheet)
        Next

        Return sheetMappingList

    End Function

    Private Function GetSheetMappingsByWorksheet(worksheet As IWorksheet) As IEnumerable(Of SheetMapping)
        Dim sheetName As String = worksheet.Name

        Dim names = worksheet.Names

        ' Only names containing the prefix count. Grouping them by the 32-character Id gives one
        ' group, and one Load, per stored mapping.
        Dim sheetMappingNames = names.Where(Function(n) n.Name.Contains(SheetMappingPrefix))

        Dim nameLookup = sheetMappingNames.ToLookup(
            Function(n) GetObjectId(n.Name),
            Function(n) n)
        Dim sheetMappingList As New List(Of SheetMapping)
        For Each nameGroup In nameLookup

            Dim sheetMapping = Load(nameGroup.Key, nameGroup)
            If sheetMapping IsNot Nothing Then
                ' The sheet the names were found on overrides whatever sheet name was stored.
                sheetMapping.SheetName = sheetName
                sheetMappingList.Add(sheetMapping)
            End If

        Next

        Return sheetMappingList

    End Function

    ''' <summary>
    ''' Goes straight to Save, which replaces names rather than failing when the mapping already
    ''' exists.
    ''' </summary>
    Public Sub Insert(sheetMapping As SheetMapping) Implements ISheetMappingRespository.Insert
        Me.Save(sheetMapping)
        Return
    End Sub

    Public Sub Delete(sm As SheetMapping) Implements ISheetMappingRespository.Delete

        ' When no worksheet matches SheetName, the workbook is left unchanged. Otherwise the
        ' prefix goes to NameManager, which Using disposes once its names are deleted.
        Dim prefix As String = GetObjectPrefix(sm.Id)

        Dim worksheet = GetWorkSheet(sm.SheetName)
        If worksheet IsNot Nothing Then
            Using nm As NameManager = New NameManager(prefix, worksheet)
                nm.DeleteObjectNames()
            End Using
        End If

        Return
    End Sub

    Public Sub Update(sheetMapping As SheetMapping) Implements ISheetMappingRespository.Update

        Me.Save(sheetMapping)
        Return

    End Sub
End Class
