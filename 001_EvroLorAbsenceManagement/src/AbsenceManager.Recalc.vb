Partial Public Class AbsenceManager

    ''' <summary>
    ''' The year NeuCalc_DoWork is working on: its loops over the years count through this field.
    ''' </summary>
    Private year As Integer

End Class
