Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public Module IRange_ExpandCollapseTest

	''' <summary>
	''' Tests if the start of the ranges can expand or collapse.
	''' Removes any expand/collapse values that were added to test this.
	''' </summary>
	<System.Runtime.CompilerServices.Extension()> _
	Public Function ExpandCollapseTestX(target As Interfaces.Excel.IRange, _
										objectType As XDIFObjectType, _
										Optional ByRef showDetail As Boolean = False) As Boolean
		Select Case objectType
			Case XDIFObjectType.Column 'Check columns
				Try
					showDetail = target.Columns(0).ShowDetail
					' Flipping the state and writing the original back proves the setter works; an
					' exception from either write means no outline here, so False is returned.
					target.Columns(0).ShowDetail = Not showDetail
					target.Columns(0).ShowDetail = showDetail
					Return True
				Catch
					Return False
				End Try

			Case XDIFObjectType.Row 'Check rows
				Try
					'Use rows(0).ShowDetail property to decide if this collapses
					showDetail = target.Rows(0).ShowDetail
					target.Rows(0).ShowDetail = Not showDetail
					target.Rows(0).ShowDetail = showDetail
					Return True
				Catch
					Return False
				End Try

			' Any other object type cannot be tested and reports False, leaving showDetail as
			' passed in.
			Case Else
				Return False

		End Select
	End Function

End Module
End Namespace
