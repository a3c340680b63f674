' Stand-ins for the host's common helpers.
Namespace EarthSoft.Common

    ''' <summary>Hands out log4net loggers.</summary>
    Public NotInheritable Class log4net
        Public Shared Function GetLogger(ByVal type As Type) As Global.log4net.ILog
            Return Global.log4net.LogManager.GetLogger(type)
        End Function
    End Class

    ''' <summary>The host's DataSet helper; the handler only creates one.</summary>
    Public Class DataSetHelper
    End Class

End Namespace
