' Wraps a worksheet visualisation control so the shared DataObject build, clear and delete flow
' can drive it through workbook macros. An object built from a starting cell and a Visualisation
' is inserted by running InsertVisualisationControl. One rebuilt from its id and application takes
' its destination from the workbook names and is refreshed by an OnTime call to
' UpdateVisualisationControl. Delete clears the control and then removes the object's workbook
' names.
Imports System.ComponentModel
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Represents a Visualisation in a worksheet
    ''' </summary>
    Public NotInheritable Class DataVisualisation : Inherits DataObject

        ''' <summary>
        ''' Milliseconds to wait before the scheduled update macro runs; zero schedules it for the
        ''' current time.
        ''' </summary>
        Private _UpdateDelay As Integer = 0

        Public ReadOnly Property Visualisation As Visualisation
            Get
                ' Loaded lazily: the name stored in the workbook for UniqueId is looked up in
                ' VisualisationManager, and the result is cached for later calls.
                If XDIFObject Is Nothing Then
                    XDIFObject = VisualisationManager.Visualisations(NameManager.GetObjectName(UniqueId, Application))
                End If

                Return XDIFObject
            End Get
        End Property

        Public Property UpdateDelay() As Integer
            Get
                Return _UpdateDelay
            End Get
            Set(value As Integer)
                _UpdateDelay = value
            End Set
        End Property

        Public Sub New(startingCell As IRange, visualisation As Visualisation)
            MyBase.New(startingCell)

            Me.ObjectType = XDIFObjectType.Visualisation
            XDIFObject = visualisation
            ' If validation throws, DestinationRange is never set and the object is not marked
            ' new.
            ValidateDestination(startingCell)
            DestinationRange = startingCell
            IsNew = True
        End Sub

        Public Sub New(uniqueId As String, application As IApplication)

            MyBase.New(uniqueId, application)

            ' The destination cell is read from the names kept for this id, and the manager is
            ' disposed at once.
            Using manager = New NameManager(uniqueId, application)
                Me.StartingCell = manager.GetDestinationRange
            End Using

            DestinationRange = StartingCell

        End Sub

        Public Overrides Function Build() As IRange

            BuildStartedAt = Now

            If ObjectType = XDIFObjectType.None Then Throw New ArgumentException("Object type not set.")

            Dim cancelArgs As New CancelEventArgs
            OnUpdating(cancelArgs)

            ' A handler of the updating event can cancel, which skips the macro calls and the
            ' updated event.
            If Not cancelArgs.Cancel Then

                ' Begin - Set up stuff like calculation and screen updating and stuff like that
                Dim StateManager = New ExcelStateManager With {.ChangeCalculationMode = False, .SwitchSheetsOnRestore = False}
                Try
                    If IsNew Then
                        Application.Run("InsertVisualisationControl", UniqueId)
                    Else
                        ' With UpdateDelay 500 the update runs about half a second after Build
                        ' returns; the id sits in double quotes inside the single-quoted macro
                        ' text so Excel passes it as the macro's argument.
                        Application.OnTime(DateTime.Now.AddMilliseconds(UpdateDelay), "'UpdateVisualisationControl """ & UniqueId & """'")
                    End If

                Catch ex As Exception
                    Throw
                Finally
                    ' Raised in Finally so listeners hear of the update even when the macro call
                    ' throws; Excel state is restored after.
                    OnUpdated(EventArgs.Empty)

                    StateManager.RestoreState()
                End Try
            End If

            If RefreshErrorsoccurred Then
                InsightMsgBox.Show($"An error occurred updating the {NameOf(Visualisation)} '{Visualisation.Description}' - could not set the value for at least one cell. You should check the returned results")
            End If

            Return DestinationRange

        End Function

        Public Sub SetDestinationRange(range As IRange)
            DestinationRange = range
        End Sub

        Public Overrides Sub Clear()

            Application.Run("DeleteVisualisationControl", UniqueId)

        End Sub

        Public Overrides Function Delete(worksheet As Interfaces.Excel.IWorksheet, Optional clearData As Boolean = True) As Boolean

            Dim worksheetApplication = worksheet.Application

            Dim StateManager = New ExcelStateManager
            Try
                StateManager.SetToManual()

                Me.RemoveAssociatedListObjects()

                Try

                    If clearData Then
                        Me.Clear()
                    End If

                    Dim error_message As String = "An error occurred removing the {0} '{1}' - {2} "

                    If RefreshErrorsoccurred Then
                        InsightMsgBox.Show(String.Format(error_message, Visualisation.GetTypeDescription(), Visualisation.Description, "could not clear the value for at least one cell. "))
                    End If

                Finally
                    ' Names are deleted in Finally so the workbook drops this object even when
                    ' clearing fails.
                    NameManager.DeleteObjectNames(UniqueId, Application)
                End Try
            Finally
                StateManager.RestoreState()
            End Try

            Return True

        End Function

        Public Overrides Sub ApplyStyle()
        End Sub

    End Class
End Namespace
