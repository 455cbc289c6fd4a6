' Runs TaskDaemon as a Windows service. OnStart creates the daemon, and OnStop disposes it and
' clears the field, so it lives only between those two callbacks.
Imports System.ComponentModel
Imports System.ServiceProcess

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class PlantControlSystemService
	Inherits ServiceBase

	Private components As System.ComponentModel.IContainer
	Private m_tsTaskDaemon As TaskDaemon

	Public Sub New()
		InitializeComponent()
	End Sub

	<System.Diagnostics.DebuggerNonUserCode()>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	<System.Diagnostics.DebuggerStepThrough()>
	Private Sub InitializeComponent()
		Me.ServiceName = "Valtatia Plant Control System Service"
	End Sub

	Protected Overrides Sub OnStart(args As String())
		m_tsTaskDaemon = New TaskDaemon()
	End Sub

	Protected Overrides Sub OnStop()
		' Guards against a stop that arrives when no daemon exists.
		If m_tsTaskDaemon IsNot Nothing Then
			m_tsTaskDaemon.Dispose()
			m_tsTaskDaemon = Nothing
		End If

	End Sub

End Class
