''' <summary>
''' Generic contract over class entities: insert, update, list them, and delete by Guid.
''' </summary>
Public Interface IRepository(Of T As Class)

    Sub Delete(id As Guid)

    Function GetAll() As IEnumerable(Of T)

    Sub Insert(entity As T)

    Sub Update(entity As T)

End Interface
