Namespace PlantControlSystem.Service.DataContracts

	''' <summary>
	''' A scheduled task that gets both connection strings directly.
	''' </summary>
	Public Interface IScheduledTask
		Sub RunTask(strPcsConnection As String, strSmsConnection As String, dNow As Date, dicParameters As Dictionary(Of String, String))
	End Interface

	''' <summary>
	''' A scheduled task whose constructor may ask for the plugin services by their interface
	''' types; the same services come through the provider.
	''' </summary>
	Public Interface IScheduledTask2
		Function RunTaskAsync(dNow As Date, dicParameters As Dictionary(Of String, String), spProvider As IServiceProvider) As Task
	End Interface

	''' <summary>
	''' Names a task class for the plugin host: the description is the task type's name in the
	''' ServiceTasksType table, and the usage text is shown on the Task Types tab.
	''' </summary>
	<AttributeUsage(AttributeTargets.Class)>
	Public Class ScheduledTaskAttribute
		Inherits Attribute

		Public ReadOnly Property Description As String
		Public ReadOnly Property Usage As String
		''' <summary>
		''' For IScheduledTask2 tasks: append the parameter list to the usage text.
		''' </summary>
		Public Property AutoGenerateUsage As Boolean = True

		Public Sub New(strDescription As String, Optional strUsage As String = Nothing)
			Description = strDescription
			Usage = strUsage
		End Sub
	End Class

	''' <summary>
	''' One parameter of an IScheduledTask2 task, shown in the schedule entry editor's grid.
	''' </summary>
	<AttributeUsage(AttributeTargets.Class, AllowMultiple:=True)>
	Public Class ScheduledTask2ParamAttribute
		Inherits Attribute

		Public ReadOnly Property Name As String
		Public ReadOnly Property Type As Type
		Public Property Required As Boolean
		Public Property Category As String = "Parameters"
		Public Property Description As String = String.Empty

		Public Sub New(strName As String, tType As Type)
			Name = strName
			Type = tType
		End Sub
	End Class

	Public Interface IPluginConfigService
		Property PcsConfigValue(configKey As String) As String
		Property SmsConfigValue(configKey As String) As String
	End Interface

	Public Interface IPluginBarTenderService
		Sub PrintWithParam(strFileName As String, intQty As Integer, strPromptName As String, strPromptValue As String)
	End Interface

	Public Interface IPluginLoggerService
		Sub LogError(strMessage As String)
	End Interface

End Namespace
