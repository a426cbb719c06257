Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.NetSuite.WebServices

Public Module Record_FieldOfType

    ''' <summary>
    ''' Means for retrieving the given <typeparamref name="T"/> instance 
    ''' of the desired custom field subtype specified by <paramref name="target"/> (locates by script id).
    ''' If such a record is not detected, creates, assigns and register a new instance of <typeparamref name="T"/>
    ''' </summary>
    <Extension()>
    Public Function FieldOfType(Of T As CustomFieldRef)(target As Record, scriptId As String) As T
        ' The property is looked up by name, so the record's runtime type must expose a public
        ' customFieldList property; if it does not, GetProperty returns Nothing and this line
        ' throws.
        Dim fieldList As CustomFieldRef() = target.GetType().GetProperty("customFieldList").GetValue(target, Nothing)
        Dim field As CustomFieldRef = GetFieldByScriptId(Of T)(fieldList, scriptId)

        If field Is Nothing Then
            field = AddNewField(Of T)(fieldList, scriptId)

            ' AddNewField replaces the array rather than growing it, so the new array must be
            ' written back here or the added field never reaches the record.
            target.GetType().GetProperty("customFieldList").SetValue(target, fieldList, Nothing)
        End If

        Return CType(field, T)
    End Function

    ''' <summary>
    ''' The field of type <typeparamref name="T"/> with this script id on the record, or Nothing;
    ''' unlike FieldOfType it adds none.
    ''' </summary>
    <Extension()>
    Public Function GetFieldByScriptId(Of T As CustomFieldRef)(target As Record, scriptId As String) As T
        Dim fieldList As CustomFieldRef() = target.GetType().GetProperty("customFieldList").GetValue(target, Nothing)
        Return CType(GetFieldByScriptId(Of T)(fieldList, scriptId), T)
    End Function

    ''' <summary>
    ''' Means for retrieving the given <typeparamref name="T"/> instance 
    ''' of the desired custom field subtype specified <paramref name="fieldList"/> array with specified <paramref name="scriptId"/>
    ''' </summary>
    Private Function GetFieldByScriptId(Of T As CustomFieldRef)(
                         fieldList As IEnumerable(Of CustomFieldRef),
                         scriptId As String) As CustomFieldRef

        Dim field As CustomFieldRef = Nothing

        If fieldList IsNot Nothing Then
            ' Only fields of type T are matched, using a case-sensitive comparison.
            ' SingleOrDefault throws if two such fields share the script id, and an item with
            ' no scriptId throws on ToString.
            field = (From item In fieldList
                         Where TypeOf (item) Is T AndAlso
                         item.GetType().GetProperty("scriptId").GetValue(item, Nothing).ToString() = scriptId).SingleOrDefault()
        End If

        Return field
    End Function

    ''' <summary>
    ''' Helper method for safely adding a new item to the target array
    ''' Takes a copy of the target array, adds the new item and reassigns "fieldList"
    ''' </summary>
    Private Function AddNewField(Of T As CustomFieldRef)(
                      ByRef fieldList As CustomFieldRef(),
                      newScriptId As String) As CustomFieldRef

        Dim newList As New List(Of CustomFieldRef)

        If fieldList IsNot Nothing Then
            newList.AddRange(fieldList)
        End If

        ' T needs a public parameterless constructor. Only scriptId is set, so the caller must
        ' fill in the value.
        Dim newItem As CustomFieldRef = Activator.CreateInstance(GetType(T))

        newItem.GetType().GetProperty("scriptId").SetValue(newItem, newScriptId, Nothing)

        newList.Add(newItem)
        ' Because fieldList is ByRef, the caller's variable now points to the new array and
        ' the old array is left unchanged.
        fieldList = newList.ToArray()

        Return newItem
    End Function

End Module
