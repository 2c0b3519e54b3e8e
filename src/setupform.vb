''' <summary>
''' Has no members here; a day-takings test reads its TextBox15.
''' </summary>
Public Class setupform

End Class
