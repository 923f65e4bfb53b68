''' <summary>
''' The process list that DPMKMain's designer creates as lstProcess.
''' </summary>
Public Class QListView
    Inherits ListView
End Class
