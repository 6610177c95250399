''' <summary>
''' Holds one untyped reference to the spreadsheet application; it is stored and returned as given.
''' </summary>
Public Class z0xlsInfo
  '-----------------------------------------------------------------
  'data model
  '-----------------------------------------------------------------
Private MobjApp as object

Private Sub Class_Initialize()
End Sub

Public Sub New()
Class_Initialize
End Sub

'===================================================================================================
'class destructor
'--------------------------------------------------------------------------------------------------
Private Sub Class_Terminate()
		MobjApp = Nothing
End Sub

''' <summary>
''' Clearing the reference here only drops it; the application itself is not closed.
''' </summary>
Protected Overrides Sub Finalize()
  Class_Terminate()
		Call MyBase.Finalize()
End Sub

' properties for z0xlsInfo Class
Public Property objApp() as object
  get
    'get the excel document object instantiated
    Return MobjApp
  End Get
  Set(value as object)

    'set the excel document
    MobjApp = value

  End Set
End Property

End Class
