Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.SessionState

''' <summary>
'''		Summary of Global.
''' </summary>
Public Class [Global]
	Inherits System.Web.HttpApplication

#Region " Component Designer Generated Code "

	''' <summary>
	''' Required by the Component Designer
	''' </summary>
	Private components As System.ComponentModel.IContainer

	Public Sub New()
		MyBase.New()

		' This call is required by the Component Designer.
		InitializeComponent()

		' Add any constructor code after InitializeComponent call
	End Sub

	''' <summary>
	''' Required method for Designer support - do not modify
	''' the contents of this method with the code editor.
	''' </summary>
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		components = New System.ComponentModel.Container()
	End Sub

#End Region

    Public Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)

	End Sub

    Public Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Public Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Public Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)

	End Sub

	Public Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)

	End Sub

    Public Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Public Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

End Class
