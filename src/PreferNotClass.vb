''' <summary>
''' Has no members, so an instance holds no data and does nothing of its own.
''' </summary>
Public Class PreferNotClass
End Class
