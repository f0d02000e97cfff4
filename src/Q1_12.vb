' Declares a question class on Q1_Pj3Base that adds only its own log4net logger.
Imports log4net


Public Class Q1_12
    Inherits Q1_Pj3Base

    Private logger As ILog = LogManager.GetLogger("LQ112")

End Class
