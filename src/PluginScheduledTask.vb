' Wraps a plugin task type found by reflection, with its description, usage text and declared
' parameters, and runs it on demand. Execute builds a service provider for the profile;
' CreateNewInstance checks which task interface the type implements; InstantiateType then fills a
' constructor with services from that provider. Tasks of the newer interface run asynchronously
' under a ten-minute limit. Older tasks run synchronously with the profile's two connection
' strings. For the newer interface, usage text can be generated from the parameter attributes.
Imports System.Reflection
Imports System.Text
Imports System.Threading.Tasks
Imports PlantControlSystem.Service.DataContracts

Public Class PluginScheduledTask

	Public ReadOnly Property AssemblyRef As Assembly
	Public ReadOnly Property Type As Type
	Public ReadOnly Property Description As String
	Public ReadOnly Property Usage As String
	''' <summary>
	''' Stays Nothing when the object is built through CreateFromIScheduledTask.
	''' </summary>
	Public ReadOnly Property Parameters As List(Of ScheduledTask2ParamAttribute)

#Region "Initializers"

	Private Sub New(aAssemblyRef As Assembly, tType As Type, strDescription As String, strUsage As String)
		_AssemblyRef = aAssemblyRef
		_Type = tType
		_Description = strDescription
		_Usage = strUsage
	End Sub

	Private Sub New(aAssemblyRef As Assembly, tType As Type, strDescription As String, strUsage As String, ieParameters As IEnumerable(Of ScheduledTask2ParamAttribute))
		_AssemblyRef = aAssemblyRef
		_Type = tType
		_Description = strDescription
		_Usage = strUsage
		_Parameters = ieParameters.ToList()
	End Sub

	Public Shared Function CreateFromIScheduledTask(aAssemblyRef As Assembly, tType As Type, strDescription As String, strUsage As String) As PluginScheduledTask
		Return New PluginScheduledTask(aAssemblyRef, tType, strDescription, strUsage)
	End Function

	Public Shared Function CreateFromIScheduledTask2(assemblyRef As Assembly, type As Type, description As String, usage As String, parameters As IEnumerable(Of ScheduledTask2ParamAttribute), autoGenerateUsage As Boolean) As PluginScheduledTask
		If autoGenerateUsage Then
			Dim strGeneratedUsage As String = GenerateUsageString(parameters)
			' A null usage becomes empty, so the generated text follows a blank line only when
			' some hand-written usage remains after trimming.
			usage = If(usage?.Trim(ControlChars.Cr, ControlChars.Lf, ControlChars.Tab, " "c), String.Empty)
			If usage.Length > 0 Then
				usage = String.Concat(usage, Environment.NewLine, Environment.NewLine, strGeneratedUsage)
			Else
				usage = strGeneratedUsage
			End If
		End If
		Return New PluginScheduledTask(assemblyRef, type, description, usage, parameters)
	End Function

#End Region

	Private Function CreateNewInstance(pspProvider As PluginServiceProvider) As Object
		' The newer interface is tested first, so a type implementing both interfaces is created
		' and run as IScheduledTask2.
		If (GetType(IScheduledTask2).IsAssignableFrom(Me.Type)) Then

			Dim obj = TryCast(InstantiateType(pspProvider), IScheduledTask2)
			If obj Is Nothing Then
				Throw New ApplicationException("Instantiated plugin instance failed to expose IScheduledTask2 interface")
			End If

			Return obj

		ElseIf (GetType(IScheduledTask).IsAssignableFrom(Me.Type)) Then

			Dim obj = TryCast(InstantiateType(pspProvider), IScheduledTask)
			If obj Is Nothing Then
				Throw New ApplicationException("Instantiated plugin instance failed to expose IScheduledTask interface")
			End If

			Return obj

		End If

		Throw New ApplicationException("Plugin task does not implement IScheduledTask nor ISheduledTask2 interfaces")

	End Function

	Private Function InstantiateType(pspProvider As PluginServiceProvider) As Object
		Dim ieServicesAvailable As List(Of Type) = pspProvider.GetServiceInterfaces()

		Dim bAllParamsAvailable As Boolean
		Dim lstParams As List(Of Object)

		' Each constructor is tried in the order GetConstructors returns them, and the first one
		' whose parameter types all appear exactly in the provider's list wins. A parameterless
		' constructor always qualifies. Services already fetched for a rejected constructor are
		' dropped with its list.
		For Each ciConstructor In Me.Type.GetConstructors()
			lstParams = New List(Of Object)

			bAllParamsAvailable = True
			For Each paramInfo In ciConstructor.GetParameters()

				If Not ieServicesAvailable.Contains(paramInfo.ParameterType) Then
					bAllParamsAvailable = False
					Exit For
				End If

				lstParams.Add(pspProvider.GetService(paramInfo.ParameterType))

			Next

			If bAllParamsAvailable Then
				Return Activator.CreateInstance(Me.Type, lstParams.ToArray())
			End If

		Next

		Throw New ApplicationException("Failed to instantiate plugin instance; could not satify constructor parameters")

	End Function

	Private Shared Function GenerateUsageString(parameters As IEnumerable(Of ScheduledTask2ParamAttribute)) As String
		Dim lstSections = New List(Of String)()
		' Categories keep the order in which they first appear, and parameters within each
		' category are sorted by name. For example, a required Int32 parameter "Days" in category
		' "General" yields "General:" followed by a line "  Days (Int32, Required): ...".
		For Each cat In parameters.GroupBy(Function(p) p.Category)
			Dim sbSection = New StringBuilder()

			sbSection.Append($"{cat.Key}:")
			For Each param In cat.OrderBy(Function(p) p.Name)
				sbSection.AppendLine()
				sbSection.Append($"  {param.Name} ({GetTypeFriendlyName(param.Type)}, {If(param.Required, "Required", "Optional")}): {param.Description}")
			Next

			lstSections.Add(sbSection.ToString())
		Next

		Return String.Join(Environment.NewLine & Environment.NewLine, lstSections)
	End Function

	''' <summary>
	''' The arity suffix is cut and arguments recurse. For example, a Dictionary of String to List
	''' of Int32 is named "Dictionary`2", which becomes "Dictionary&lt;String,
	''' List&lt;Int32&gt;&gt;".
	''' </summary>
	Private Shared Function GetTypeFriendlyName(type As Type) As String
		If Not type.IsGenericType Then Return type.Name

		Dim name As String = type.GetGenericTypeDefinition().Name
		If name.Contains("`") Then name = name.Substring(0, name.IndexOf("`"))

		Dim subtypes As String = String.Join(", ", type.GetGenericArguments().Select(Function(t) GetTypeFriendlyName(t)))

		Return $"{name}<{subtypes}>"
	End Function

	Public Async Function Execute(spProfile As ServiceProfile, dNow As Date, dicParameters As Dictionary(Of String, String)) As Task

		Dim pspProvider = New PluginServiceProvider(spProfile, Me.Type.Name)

		Dim objTask As Object = CreateNewInstance(pspProvider)

		If TypeOf objTask Is IScheduledTask2 Then

			Dim minuteTimeout As Integer = 10
			Dim delay = Task.Delay(TimeSpan.FromMinutes(minuteTimeout))
			Dim runTask As Task = DirectCast(objTask, IScheduledTask2).RunTaskAsync(dNow, dicParameters, pspProvider)
			' When the delay wins, the run task is not cancelled and Execute returns without error
			' after logging, so the caller never sees that task's outcome.
			Dim result As Task = Await Task.WhenAny(runTask, delay)
			If result Is delay Then
				pspProvider.GetService(Of IPluginLoggerService)().LogError($"Task {Me.Type.Name} exceeded {minuteTimeout} minute timeout")
				Exit Function
			End If
			' runTask has already finished here; awaiting it rethrows any exception it ended with.
			Await runTask

		ElseIf TypeOf objTask Is IScheduledTask Then

			' Runs on the calling thread with no time limit.
			DirectCast(objTask, IScheduledTask).RunTask(spProfile.Settings.SQLConnectionPCS, spProfile.Settings.SQLConnectionSMS, dNow, dicParameters)

		End If


	End Function

End Class
