Imports System.ComponentModel
Imports System.Configuration.Install
Imports CustomActions.Act_Shared
Imports RegVerLib.Questionaire

<RunInstaller(True)> Public Class Installer1
    Inherits System.Configuration.Install.Installer

#Region " Component Designer generated code "

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add initialization code after the call to InitializeComponent

    End Sub

    ''' <summary>
    ''' Runs the base uninstall first; if that throws, the deactivation prompt is never shown.
    ''' </summary>
    Public Overloads Overrides Sub Uninstall(ByVal savedState As IDictionary)
        MyBase.Uninstall(savedState)

        EnsureDeactivation()
    End Sub

    Public Sub EnsureDeactivation()
        'Set the registry for this licence checker....
        RegVerLib.modRegistry.g_RegVerLibReg.SetAppName("IXTETO")

        ' Without the machine test, any stored licence key and activation key count as activated,
        ' so deactivation is offered even where the machine check would fail.
        If IsSeatActivated(EWithMacTest.No) Then
            'Can prompt them, showing the instructions on how to manually de-activate (i.e. deactivate not on the same computer)
            'or auto-deactivate
            Dim sMessage As String = ""
            sMessage &= "Brabevik is currently activated on this computer." & vbCrLf & vbCrLf
            sMessage &= "In order to allow you to activate Brabevik on a different computer using the same licence you MUST deactivate it on this computer first." & vbCrLf
            sMessage &= "If this computer is connected to the web then deactivation will only take a few seconds.  If it is not connected you will be given a code which you can write down and use at our deactivation web site later." & vbCrLf & vbCrLf
            sMessage &= "If you do not deactivate now you will have to re-install Brabevik on this computer to do so later." & vbCrLf
            sMessage &= "Do you want do deactivate the Brabevik licence on this computer now?"

            ' Answering No leaves the seat activated and the uninstall carries on.
            If MsgBox(sMessage, MsgBoxStyle.YesNo, "Do you want to deactivate the Brabevik License on this computer?") = MsgBoxResult.Yes Then
                Dim WDeactivationDlg As Un_WDeactivationDlg
                WDeactivationDlg = New Un_WDeactivationDlg
                ' Deactivate....
                WDeactivationDlg.ShowDialog()
            End If
        Else
            ' Paid copies that are not activated get neither the deactivation offer nor the
            ' questionnaire.
            If Not RegVerLib.modRegistry.p_bIsPaidfor Then
                DealWithTerminalQuestionaireOportunity(Nothing, New CRejectionReasons_BrabeVik, k_ProductId_Brabevik, "BrabeVik", "2.0.1")
            End If
        End If
    End Sub
End Class
