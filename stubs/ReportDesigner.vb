' Stand-in for the report designer, a separate program that is not rebuilt here: a plain dialog
' that shows what the hosted form hands over and gives back what the user leaves in it.
Namespace ReportDesigner

    Public Class RDbReportDesigner
        Public Property ReportName As String = String.Empty
        Public Property ReportText As String = String.Empty
        Public Property ReportHeight As Integer
        Public Property ReportWidth As Integer
        Public Property DATA_SOURCES_MAPPING As System.Array

        ' Shows the dialog modally. On OK the fields and the grid's rows, in order, are taken back.
        Public Function RunFromWAD() As DialogResult
            Dim lRows As New BindingList(Of IMultiDataProviderHostedForm.DataSource)
            If DATA_SOURCES_MAPPING IsNot Nothing Then
                For Each lSource As IMultiDataProviderHostedForm.DataSource In DATA_SOURCES_MAPPING
                    If lSource IsNot Nothing Then lRows.Add(lSource)
                Next
            End If
            Using lForm As New Form With {.Name = "RDbReportDesigner", .Text = "Report Designer", .Width = 640, .Height = 400}
                Dim lName As New TextBox With {.Name = "ReportName", .Text = ReportName}
                Dim lText As New TextBox With {.Name = "ReportText", .Text = ReportText}
                Dim lHeight As New NumericUpDown With {.Name = "ReportHeight", .Minimum = Integer.MinValue, .Maximum = Integer.MaxValue, .Value = ReportHeight}
                Dim lWidth As New NumericUpDown With {.Name = "ReportWidth", .Minimum = Integer.MinValue, .Maximum = Integer.MaxValue, .Value = ReportWidth}
                Dim lFields As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
                lFields.Controls.AddRange({New Label With {.Text = "Name", .AutoSize = True}, lName, New Label With {.Text = "Text", .AutoSize = True}, lText,
                                           New Label With {.Text = "Height", .AutoSize = True}, lHeight, New Label With {.Text = "Width", .AutoSize = True}, lWidth})
                ' Rows are added with the Add button: the grid's own new row adds stray rows under Mono.
                Dim lGrid As New DataGridView With {.Name = "DataSources", .Dock = DockStyle.Fill, .DataSource = lRows, .AllowUserToAddRows = False}
                Dim lAdd As New Button With {.Name = "Add", .Text = "Add"}
                AddHandler lAdd.Click, Sub() lRows.Add(New IMultiDataProviderHostedForm.DataSource)
                Dim lOK As New Button With {.Name = "OK", .Text = "OK", .DialogResult = DialogResult.OK}
                Dim lCancel As New Button With {.Name = "Cancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
                Dim lButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
                lButtons.Controls.AddRange({lCancel, lOK, lAdd})
                lForm.Controls.AddRange({lGrid, lFields, lButtons})
                lForm.AcceptButton = lOK
                lForm.CancelButton = lCancel
                If lForm.ShowDialog() = DialogResult.OK Then
                    ReportName = lName.Text
                    ReportText = lText.Text
                    ReportHeight = CInt(lHeight.Value)
                    ReportWidth = CInt(lWidth.Value)
                    DATA_SOURCES_MAPPING = lRows.ToArray()
                End If
                Return lForm.DialogResult
            End Using
        End Function
    End Class

End Namespace
