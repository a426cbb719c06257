' Bundles the inputs of a model build (tables, output path, model name and whether to open the
' result) into event data. The values are fixed at construction and exposed only through read-only
' properties.
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel
Namespace Fenmetia.Insight
	Public Class BuildModelEventArgs
		Inherits EventArgs

		Private ReadOnly _tables As ICollection(Of DBTable)
		Private ReadOnly _outpath As String
		Private ReadOnly _modelName As String
		Private ReadOnly _openOutput As Boolean

		Public ReadOnly Property Tables As ICollection(Of DBTable)
			Get
				Return _tables
			End Get
		End Property

		Public ReadOnly Property OutputPath As String
			Get
				Return _outpath
			End Get
		End Property
		Public ReadOnly Property ModelName As String
			Get
				Return _modelName
			End Get
		End Property

		Public ReadOnly Property OpenOutput As Boolean
			Get
				Return _openOutput
			End Get
		End Property

		''' <summary>
		''' The collection reference is stored as given, not copied, so later changes the caller
		''' makes to it show through Tables.
		''' </summary>
		Public Sub New(tables As ICollection(Of DBTable), path As String, modelName As String, openOutput As Boolean)
			Me._tables = tables
			Me._outpath = path
			Me._modelName = modelName
			Me._openOutput = openOutput
		End Sub
	End Class
End Namespace
