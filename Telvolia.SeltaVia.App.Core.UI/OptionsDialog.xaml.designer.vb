Partial Class OptionsDialog
    Inherits System.Windows.Window

    Friend WithEvents LoadCombobox As System.Windows.Controls.GroupBox
    Friend WithEvents cboDataLists As System.Windows.Controls.ComboBox
    Friend WithEvents btnLoad As System.Windows.Controls.Button
    Friend WithEvents EditTextbox As System.Windows.Controls.StackPanel
    Friend WithEvents LoadButton As System.Windows.Controls.Button
    Friend WithEvents dgOptions As System.Windows.Controls.DataGrid
    Friend WithEvents ImageColumn As System.Windows.Controls.DataGridTemplateColumn
    Friend WithEvents StdColumn As System.Windows.Controls.DataGridTemplateColumn
    Friend WithEvents TargetColumn As System.Windows.Controls.DataGridComboBoxColumn
    Friend WithEvents StyleColumn As System.Windows.Controls.DataGridTemplateColumn
    Friend WithEvents colEdit As System.Windows.Controls.DataGridTemplateColumn
    Public TextSizes
End Class
