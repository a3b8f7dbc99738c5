' Runs custom actions for a setup package, which installer tooling discovers through
' RunInstaller(True). Install, Uninstall and Rollback only defer to the base Installer. Commit
' builds a dictionary from the installer context parameters and logs each entry. It then hands
' that same dictionary, in order, to the child session setup, the Chrome profile creation and the
' Edge profile creation.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports SOLDEREX.COMMON.LOG

<RunInstaller(True)>
Public Class ComponentInstaller
    Inherits Installer

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Only the managed container is released, and only on an explicit dispose; the base
            ' dispose runs in Finally even if that throws.
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Public Overrides Sub Install(stateSaver As IDictionary)
        MyBase.Install(stateSaver)
    End Sub

    Public Overrides Sub Uninstall(savedState As IDictionary)
        MyBase.Uninstall(savedState)
    End Sub

    Public Overrides Sub Rollback(savedState As IDictionary)
        MyBase.Rollback(savedState)
    End Sub

    Public Overrides Sub Commit(savedState As IDictionary)
        MyBase.Commit(savedState)
        Dim ParamsDict As New Dictionary(Of String, String)
        ' A parameter whose value is null or empty never reaches the dictionary, so the helpers
        ' see such a key as absent.
        For Each key In Context.Parameters.Keys
            ' An error on one parameter, such as a duplicate key in Add, is swallowed, so only
            ' that key is skipped and the loop goes on.
            Try
                If Not String.IsNullOrEmpty(Context.Parameters(key)) Then
                    ' Surrounding spaces and every trailing backslash are removed, so a passed
                    ' value such as "C:\Bots\\ " becomes "C:\Bots".
                    ParamsDict.Add(key, Context.Parameters(key).Trim.TrimEnd("\"c))
                    Logger.Write(key & ":" & ParamsDict(key))
                End If
            Catch ex As Exception
            End Try
        Next

        ' An exception in any step is logged, skips the steps after it and does not fail the
        ' commit, so Edge profiles are created only when the child session and Chrome steps
        ' succeeded.
        Try
            ChildSessionHelper.RegisterAndEnableChildSession(ParamsDict)

            Dim chromeHelper = New ChromeHelper
            chromeHelper.CreateProfileForBotSession(ParamsDict)

            Dim edgeHelper = New EdgeHelper
            edgeHelper.CreateProfileForBotSession(ParamsDict)

            Logger.Write("Finished RDA Installer")

        Catch ex As Exception
            Logger.Write(ex, "RDA Installer failed.")
        End Try
    End Sub

End Class
