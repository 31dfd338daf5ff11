Imports Inventor
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Namespace Export_IFC
	''' <summary>
	''' This is the COM identity of the add-in server. Changing the GUID registers it as a different
	''' class.
	''' </summary>
	<GuidAttribute("46c0a470-468b-43fb-ac0a-509bb765312f"), ProgIdAttribute("Export_IFC.StandardAddInServer")> _
	Public Class StandardAddInServer
		Implements Inventor.ApplicationAddInServer

		''' <summary>
		''' WithEvents makes the OnResetRibbonInterface handler attach when this field is assigned
		''' and detach when it is set to Nothing.
		''' </summary>
		Private WithEvents m_uiEvents As UserInterfaceEvents

        Public Sub Activate(ByVal addInSiteObject As ApplicationAddInSite, ByVal firstTime As Boolean) Implements Inventor.ApplicationAddInServer.Activate

			' This method is called by Inventor when it loads the addin.
			' The AddInSiteObject provides access to the Inventor Application object.
			' The FirstTime flag indicates if the addin is loaded for the first time.

			' Initialize AddIn members.
            g_inventorApplication = addInSiteObject.Application
            m_uiEvents = g_inventorApplication.UserInterfaceManager.UserInterfaceEvents

            ' control a instalação do modulo
            If firstTime = True Then
                ' The ribbon is built only on the first load. After that, the reset handler below
                ' rebuilds it.
                Call AddToUserInterface()
            End If

        End Sub

        Public Sub Deactivate() Implements Inventor.ApplicationAddInServer.Deactivate
			' This method is called by Inventor when the AddIn is unloaded.
			' The AddIn will be unloaded either manually by the user or
			' when the Inventor session is terminated.

			' Release objects.
			m_uiEvents = Nothing
			g_inventorApplication = Nothing
			' This forces release of the runtime wrappers around the Inventor objects cleared
			' above before the add-in unloads.
			System.GC.Collect()
			System.GC.WaitForPendingFinalizers()


		End Sub

        Public ReadOnly Property Automation() As Object Implements Inventor.ApplicationAddInServer.Automation
			' This property is provided to allow the AddIn to expose an API
			' of its own to other programs. Typically, this  would be done by
			' implementing the AddIn's API interface in a class and returning
			' that class object through this property.

			Get
				Return Nothing
			End Get
		End Property

		Public Sub ExecuteCommand(ByVal commandID As Integer) Implements Inventor.ApplicationAddInServer.ExecuteCommand
			' Note: this method is now obsolete, you should use the 
			' ControlDefinition functionality for implementing commands.
		End Sub


		''' <summary>
		''' Called on first load and on every ribbon reset, so CreateRibbonCustom can run more than
		''' once per session.
		''' </summary>
		Private Sub AddToUserInterface()
			CreateRibbonCustom()
		End Sub

		' Sub where the rihbon is re-created when the ribbon is reset.
		Private Sub m_uiEvents_OnResetRibbonInterface(ByVal Context As Inventor.NameValueMap) Handles m_uiEvents.OnResetRibbonInterface
			' Add the ribbon when the ribbon is reset.
			AddToUserInterface()
		End Sub

	End Class
End Namespace
