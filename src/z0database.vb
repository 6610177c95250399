''' <summary>
''' A database access object, handed out by z1daoFactory.getDao.
''' </summary>
Public Class z0database
End Class
