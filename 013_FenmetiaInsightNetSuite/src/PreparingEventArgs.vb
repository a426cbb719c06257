''' <summary>
''' Defines public properites to Progress. This class is used as the parameter for the Preparing event.The Preparing event is invoked before the DoWork loop which defines the upload of the currentSheet.
''' The harness (If used in an application) if appropriate, To tell the UploadMgr to cancel the upload.
''' </summary>
Public Class PreparingEventArgs
	Inherits System.ComponentModel.CancelEventArgs
#Region "Properties"
	''' <summary>
	''' Gets The name Of the sheet that will be uploaded.
	''' </summary>
	Public ReadOnly Property SheetName() As String
		Get
			Return _SheetName
		End Get
	End Property
	Private _SheetName As String

	''' <summary>
	''' Gets the index of the Spreadsheet being processed from the collection of sheets.
	''' </summary>
	Public ReadOnly Property SheetIndex() As Integer
		Get
			Return _SheetIndex
		End Get
	End Property
	Private _SheetIndex As Integer

	''' <summary>
	''' Get the total number of sheet in the SheetCollection.
	''' </summary>
	Public ReadOnly Property SheetCount() As Integer
		Get
			Return _SheetCount
		End Get
	End Property
	Private _SheetCount As Integer
#End Region

#Region "Methods"
	''' <summary>
	''' Initializes a new instance of PreparingEventArgs with the specifed parameters.
	''' </summary>
	Public Sub New(ByVal sheetName As String, ByVal sheetIndex As Integer, ByVal sheetCount As Integer)
		' The values are only stored; nothing checks that the index lies within SheetCount.
		Me._SheetName = sheetName
		Me._SheetIndex = sheetIndex
		Me._SheetCount = sheetCount
	End Sub
#End Region
End Class

''' <summary>
''' Inherits CancelEventArgs, so a handler can set Cancel. The sheet name is fixed at
''' construction.
''' </summary>
Public Class ProgressCompleteEventArgs
	Inherits System.ComponentModel.CancelEventArgs
#Region "Properties"
	Public ReadOnly Property SheetName() As String
		Get
			Return Me._SheetName
		End Get
	End Property
	Private _SheetName As String
#End Region

#Region "Methods"
	Public Sub New(sheetName As String)
		Me._SheetName = sheetName
	End Sub
#End Region
End Class

''' <summary>
''' Batch progress that also carries the write responses for the batch's records.
''' </summary>
Public Class UploadBatchUploadedEventArgs
	Inherits ProgressChangedEventArgs

#Region "Constructors"
	Public Sub New(ByVal currentIndex As Integer,
				   ByVal itemCount As Integer,
				   ByVal batchIndex As Integer,
				   ByVal batchCount As Integer,
				   ByVal recordList As IEnumerable(Of WebServices.Record),
				   ByVal responseList As IEnumerable(Of WebServices.WriteResponse),
				   ByVal sheetName As String,
				   ByVal sheetIndex As Integer,
				   ByVal sheetCount As Integer
				   )
           ' Item and sheet progress go to the base class; batch position and lists are kept
           ' here.
           MyBase.New(currentIndex, itemCount, sheetName, sheetIndex, sheetCount)
           ' The lists are kept as passed, not copied, so a lazy sequence is enumerated only when
           ' read.
           Me._RecordList = recordList
		Me._ResponseList = responseList
		' No range check ties BatchIndex to BatchCount.
		Me._BatchIndex = batchIndex
		Me._BatchCount = batchCount
	End Sub
#End Region

#Region "Properties"
	Public ReadOnly Property BatchCount() As Integer
		Get
			Return _BatchCount
		End Get
	End Property
	Private _BatchCount As Integer

	Public ReadOnly Property BatchIndex() As Integer
		Get
			Return _BatchIndex
		End Get
	End Property
	Private _BatchIndex As Integer

	''' <summary>
	''' Get a count of records detected in the current record with errors.
	''' </summary>
	''' <returns>
	''' The total number of responses containing errors detected in the current batch.
	''' </returns>
	Public ReadOnly Property FailedCount() As Integer
		Get
			' Counted once and cached. With 10 responses of which 3 failed, every later read
			' returns 3 even if the list changes. If ResponseList is Nothing the result stays
			' -1.
			If Me._failedCount = -1 AndAlso Me.ResponseList IsNot Nothing Then
				' not yet set - set it now
				Me._failedCount = Me.ResponseList.Where(Function(response) Not response.status.isSuccess).Select(Function(response) response).Count()
			End If

			Return Me._failedCount
		End Get
	End Property
	''' <summary>
	''' Starts at -1 so FailedCount can tell an uncounted batch from one with zero failures.
	''' </summary>
	Private _failedCount As Integer = -1

	Public ReadOnly Property RecordList() As IEnumerable(Of WebServices.Record)
		Get
			Return _RecordList
		End Get
	End Property
	Private _RecordList As IEnumerable(Of WebServices.Record)

	Public ReadOnly Property ResponseList() As IEnumerable(Of WebServices.WriteResponse)
		Get
			Return _ResponseList
		End Get
	End Property
	Private _ResponseList As IEnumerable(Of WebServices.WriteResponse)
#End Region
End Class

''' <summary>
''' Batch progress that carries the records of the batch but, unlike
''' UploadBatchUploadedEventArgs, no write responses.
''' </summary>
Public Class UploadBatchUploadingEventArgs
	Inherits ProgressChangedEventArgs

#Region "Constructors"
	Public Sub New(ByVal currentIndex As Integer,
				   ByVal itemCount As Integer,
				   ByVal batchIndex As Integer,
				   ByVal batchCount As Integer,
				   ByVal recordList As IEnumerable(Of WebServices.Record),
				   ByVal sheetName As String,
				   ByVal sheetIndex As Integer,
				   ByVal sheetCount As Integer
				   )
           MyBase.New(currentIndex, itemCount, sheetName, sheetIndex, sheetCount)
           Me._RecordList = recordList
		Me._BatchIndex = batchIndex
		Me._BatchCount = batchCount
	End Sub
#End Region

#Region "Properties"
	Public ReadOnly Property RecordList() As IEnumerable(Of WebServices.Record)
		Get
			Return _RecordList
		End Get
	End Property
	Private _RecordList As IEnumerable(Of WebServices.Record)

	Public ReadOnly Property BatchIndex() As Integer
		Get
			Return _BatchIndex
		End Get
	End Property
	Private _BatchIndex As Integer

	Public ReadOnly Property BatchCount() As Integer
		Get
			Return _BatchCount
		End Get
	End Property
	Private _BatchCount As Integer
#End Region
End Class

''' <summary>
''' Defines properties to be used as the parameter to the Uploaded event.
''' </summary>
Public Class UploadedEventArgs
	Inherits System.ComponentModel.CancelEventArgs

#Region "Properties"
	Public ReadOnly Property SheetName() As String
		Get
			Return _SheetName
		End Get
	End Property
	Private _SheetName As String
#End Region

#Region "Methods"
	''' <summary>
	''' Initializes a new instance of UploadedEventArgs with the specifed parameters.
	''' </summary>
	Public Sub New(ByVal sheetName As String)
		Me._SheetName = sheetName
	End Sub
#End Region
End Class
''' <summary>
''' Defines properties to be used as the parameter to the Uploading event.
''' </summary>
Public Class UploadingEventArgs
	Inherits System.ComponentModel.CancelEventArgs

#Region "Properties"
	Public ReadOnly Property SheetName() As String
		Get
			Return _SheetName
		End Get
	End Property
	Private _SheetName As String
#End Region

#Region "Methods"

	''' <summary>
	''' Initializes a new instance of UploadingEventArgs with the specifed parameters.
	''' </summary>
	Public Sub New(ByVal sheetName As String)
		Me._SheetName = sheetName
	End Sub

#End Region
End Class
