' Starts the WPF application by loading strings and logging, hooking exception logging for both
' the dispatcher and the app domain, then ensuring file associations. Any startup failure is
' logged instead of rethrown.
Imports System.Windows
Imports System.Windows.Threading

Partial Public Class Application
	Inherits System.Windows.Application

	Protected Overrides Sub OnStartup(e As StartupEventArgs)
		MyBase.OnStartup(e)
		Try
			Strings.Init()
			LogUtils.Initialize()
			LogUtils.Log(Strings.GetString("LogStartup"))
			AddHandler AppDomain.CurrentDomain.UnhandledException, Sub(s As Object, ea As UnhandledExceptionEventArgs)
																	   ' A thrown object that is not an Exception is logged
																	   ' through its own ToString.
																	   LogUtils.Log(Strings.GetString("LogUnhandledException") & If(TypeOf ea.ExceptionObject Is Exception, TryCast(ea.ExceptionObject, Exception).ToString, ea.ExceptionObject.ToString))
																   End Sub
			AddHandler DispatcherUnhandledException, Sub(s As Object, ea As DispatcherUnhandledExceptionEventArgs)
														 LogUtils.Log(Strings.GetString("LogUnhandledException") & ea.Exception.ToString)
														 ' Marking the UI-thread exception handled keeps the
														 ' application running after it is logged.
														 ea.Handled = True
													 End Sub
			FileAssociations.EnsureFileAssociations()
			LogUtils.Log(Strings.GetString("LogAppReady"))
		Catch ex As Exception
			LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "OnStartup") & ex.ToString)
		End Try
	End Sub

End Class
