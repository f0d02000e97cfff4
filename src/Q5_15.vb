' Declares only a named logger; any other behaviour is inherited from Q5_Pj6Base.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Public Class Q5_15
    Inherits Q5_Pj6Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ515")

End Class
