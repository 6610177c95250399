''' <summary>
''' A database result set, handed out by z1daoFactory.getDbResultset.
''' </summary>
Public Class z0dbResultset
End Class
