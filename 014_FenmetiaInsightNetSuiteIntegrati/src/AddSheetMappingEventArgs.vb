''' <summary>
''' Carries read-only event data for adding a mapping: the mapping type, an index and an optional
''' parent sheet mapping. The three-argument constructor chains to the two-argument one before
''' storing the parent, so ParentSheetMapping stays Nothing whenever the shorter constructor is
''' used.
''' </summary>
Public Class AddSheetMappingEventArgs
    Inherits EventArgs
    Private _MappingType As MappingType
    Private _Index As Integer
    Private _ParentSheetMapping As SheetMapping

    Public Sub New(mappingType As MappingType, index As Integer)
        Me._MappingType = mappingType
        Me._Index = index
    End Sub


    Public Sub New(mappingType As MappingType, parentSheetMapping As SheetMapping, index As Integer)
        Me.New(mappingType, index)
        Me._ParentSheetMapping = parentSheetMapping
    End Sub

    Public ReadOnly Property MappingType As MappingType
        Get
            Return Me._MappingType
        End Get
    End Property

    Public ReadOnly Property Index As Integer
        Get
            Return Me._Index
        End Get
    End Property

    Public ReadOnly Property ParentSheetMapping As SheetMapping
        Get
            Return Me._ParentSheetMapping
        End Get
    End Property
End Class
