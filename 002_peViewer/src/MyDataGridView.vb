Public Class MyDataGridView
    Inherits DataGridView
End Class
