''' <summary>
''' Builds new database access and resultset objects on demand, returning a fresh instance on every
''' call with no caching.
''' </summary>
Module z1daoFactory
  '----------------------------------------------------------------
  'identification
  '----------------------------------------------------------------
  Private Const LCS_MODULE As String = "z1daoFactory"
  '======================================================================================
  'factory functions
  '======================================================================================
  '----------------------------------------------------------------
  'get a new database access object
  '----------------------------------------------------------------
  Function getDao() As z0database
    ' Each call creates a new z0database, so callers never share one through this function.
    Return(New z0database)
  End Function
  '-----------------------------------------------------------------------
  'get the recordset
  '-----------------------------------------------------------------------
  Public Function getDbResultset()
    ' No return type is declared, so this z0dbResultset comes back typed as Object.
    Return(New z0dbResultset)
  End Function
End Module
