' Stands in for the spreadsheet program's automation API (Microsoft.Office.Interop.Excel): the
' application and its workbook list, written from the export's calls. Workbooks live in memory and
' are written through NPOI when saved. CreateObject("Excel.Application") finds Application by its
' ProgId when Excel.dll lies beside the calling assembly or the program.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The spreadsheet program: hidden, with no workbook until one is added.</summary>
    <System.Runtime.InteropServices.ProgId("Excel.Application")>
    Public Class Application
        Private ReadOnly mWorkbooks As Workbooks

        Public Sub New()
            mWorkbooks = New Workbooks(Me)
        End Sub

        Public Property Visible As Boolean

        ''' <summary>Kept for the caller; nothing here ever prompts, so saving over a file just replaces it.</summary>
        Public Property DisplayAlerts As Boolean = True

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return mWorkbooks
            End Get
        End Property

        ''' <summary>The workbook added or activated last; Nothing when none is open.</summary>
        Public Property ActiveWorkbook As Workbook

        ''' <summary>Closes every workbook without saving.</summary>
        Public Sub Quit()
            mWorkbooks.CloseAll()
            ActiveWorkbook = Nothing
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly mApp As Application
        Private ReadOnly mList As New List(Of Workbook)

        Friend Sub New(app As Application)
            mApp = app
        End Sub

        ''' <summary>A new workbook with one sheet ("Sheet1"), made the active one.</summary>
        Public Function Add() As Workbook
            Dim wb As New Workbook(mApp)
            wb.Sheets.Add()
            mList.Add(wb)
            mApp.ActiveWorkbook = wb
            Return wb
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property

        Friend Sub Remove(wb As Workbook)
            mList.Remove(wb)
            If mApp.ActiveWorkbook Is wb Then mApp.ActiveWorkbook = If(mList.Count > 0, mList(mList.Count - 1), Nothing)
        End Sub

        Friend Sub CloseAll()
            mList.Clear()
        End Sub
    End Class

End Namespace
