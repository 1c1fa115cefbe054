' Lets the user pick a display DPI setup on a Windows Mobile device, writes it to the registry,
' then soft-resets the device so it takes effect. On load the form renames a fixed set of
' '!'-prefixed files in \windows to their plain names and sets its texts from the system LCID. It
' stops unless the OS version, display key and language checks pass. It then checks the radio
' buttons from the current registry values and saves them as a five-character snapshot. Each
' option click compares the live state against that snapshot to enable or disable the apply
' button. The uninstall menu renames the same files back to their '!' names and resets, and the
' next launch reverses that.
Imports System.IO
Imports System.IO.File
Imports System.Runtime.InteropServices


Partial Public Class Form1

    ''' <summary>
    ''' Entry point; the form runs until a menu or a failed check in CompruebaSistema ends the
    ''' application.
    ''' </summary>
    Public Shared Sub Main()
        Application.Run(New Form1)
    End Sub

    Public Sub New()
        MyBase.New()

        '
        ' Necesario para el funcionamiento del Diseñador de Windows
        '
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' LCID set by CambiaTextos; CompruebaSistema needs it set first so it can reject languages
    ''' other than 1033 and 3082.
    ''' </summary>
    Dim CodIdioma As Int32
    ''' <summary>
    ''' Snapshot from TomaValorActual, taken once the buttons mirror the registry; CompruebaCambios
    ''' compares against it.
    ''' </summary>
    Dim OpcionesIniciales As String

    ''' <summary>
    ''' Mapping written here: QVGA gives LogicalPixels 96, VGAMode 0 and Today 192 or 96; Real VGA
    ''' gives 96, VGAMode 1 and Today 96 or 48; SE VGA gives 192, VGAMode 1 and Today 192 or 96.
    ''' PoneValorInicial recognizes these same pairs, so both places must change together.
    ''' </summary>
    Private Sub btn_aplicar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_aplicar.Click

        Dim ReturnValue As MsgBoxResult
        Dim Estilo As MsgBoxStyle
        'Variable y selección de botón numérica para versiones anteriores:
        Estilo = MsgBoxStyle.OkCancel + MsgBoxStyle.Exclamation
        ReturnValue = MsgBox(MensajeConfirmacion, Estilo, Nothing)
        ' Cancel leaves the registry untouched and no reset happens.
        If ReturnValue <> MsgBoxResult.Ok Then Exit Sub

        ' QVGA and Real VGA share 96 logical pixels; only VGAMode and the Today DPI tell them
        ' apart.
        If op_qvga.Checked Or op_vga2.Checked Then
            Registry.SetInt(Registry.RootKey.LocalMachine, "Drivers\Display\GPE", "LogicalPixelsX", 96)
            Registry.SetInt(Registry.RootKey.LocalMachine, "Drivers\Display\GPE", "LogicalPixelsY", 96)
            If op_qvga.Checked Then
                Registry.SetInt(Registry.RootKey.CurrentUser, "ControlPanel\DisplayMode", "VGAMode", 0)
                If op_hoy_vga.Checked Then
                    Registry.SetInt(Registry.RootKey.CurrentUser, "Software\Microsoft\Today", "DPI", 192)
                End If
                If op_hoy_qvga.Checked Then
                    Registry.SetInt(Registry.RootKey.CurrentUser, "Software\Microsoft\Today", "DPI", 96)
                End If
            Else
                ' op_qvga is hidden when PoneValorInicial found that VGAMode did not keep a
                ' written value, and VGAMode is then left alone.
                If op_qvga.Visible Then
                    Registry.SetInt(Registry.RootKey.CurrentUser, "ControlPanel\DisplayMode", "VGAMode", 1)
                End If
                ' In VGA mode at 96 logical pixels the Today values are half those of the QVGA
                ' branch: 96 for the VGA theme, 48 for the QVGA theme.
                If op_hoy_vga.Checked Then
                    Registry.SetInt(Registry.RootKey.CurrentUser, "Software\Microsoft\Today", "DPI", 96)
                End If
                If op_hoy_qvga.Checked Then
                    Registry.SetInt(Registry.RootKey.CurrentUser, "Software\Microsoft\Today", "DPI", 48)
                End If
            End If

        End If
        If op_vga.Checked Then
            Registry.SetInt(Registry.RootKey.LocalMachine, "Drivers\Display\GPE", "LogicalPixelsX", 192)
            Registry.SetInt(Registry.RootKey.LocalMachine, "Drivers\Display\GPE", "LogicalPixelsY", 192)
            ' Same visibility guard as in the Real VGA branch.
            If op_qvga.Visible Then
                Registry.SetInt(Registry.RootKey.CurrentUser, "ControlPanel\DisplayMode", "VGAMode", 1)
            End If
            If op_hoy_vga.Checked Then
                Registry.SetInt(Registry.RootKey.CurrentUser, "Software\Microsoft\Today", "DPI", 192)
            End If
            If op_hoy_qvga.Checked Then
                Registry.SetInt(Registry.RootKey.CurrentUser, "Software\Microsoft\Today", "DPI", 96)
            End If
        End If
        ' The written values only take effect after this reset.
        SystemReset.HazSoftReset()

    End Sub

    Private Sub menu_general_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menu_general.Click
        ' Unapplied option changes are discarded.
        Application.Exit()
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Runs before the checks, so the files are restored even when a check then ends the
        ' application.
        RenombraFicheros()
        ' Must come before CompruebaSistema, which reads CodIdioma and shows the message strings
        ' set here.
        CambiaTextos()
        CompruebaSistema()
        PoneValorInicial()
        ' Taken after PoneValorInicial, so the snapshot describes what the registry currently
        ' holds.
        OpcionesIniciales = TomaValorActual()
    End Sub
    Private Sub RenombraFicheros()
        ' A Move whose source is absent or whose target already exists is skipped, so calling this
        ' again after a successful run changes nothing.
        On Error Resume Next

        System.IO.File.Move("\windows\!arrow2.96.gif", "\windows\arrow2.96.gif")
        System.IO.File.Move("\windows\!browsres.96.dll", "\windows\browsres.96.dll")
        System.IO.File.Move("\windows\!complete.96.gif", "\windows\complete.96.gif")
        System.IO.File.Move("\windows\!coreres.96.dll", "\windows\coreres.96.dll")
        System.IO.File.Move("\windows\!exappres.96.dll", "\windows\exappres.96.dll")
        System.IO.File.Move("\windows\!miscres.96.dll", "\windows\miscres.96.dll")
        System.IO.File.Move("\windows\!msim.96.dll", "\windows\msim.96.dll")
        System.IO.File.Move("\windows\!msimes.96.dll", "\windows\msimes.96.dll")
        System.IO.File.Move("\windows\!officeres.96.dll", "\windows\officeres.96.dll")
        System.IO.File.Move("\windows\!outres.96.dll", "\windows\outres.96.dll")
        System.IO.File.Move("\windows\!pegcards.96.dll", "\windows\pegcards.96.dll")
        System.IO.File.Move("\windows\!shellres.96.dll", "\windows\shellres.96.dll")
        System.IO.File.Move("\windows\!stylus2.96.gif", "\windows\stylus2.96.gif")
        System.IO.File.Move("\windows\!stylushead.96.gif", "\windows\stylushead.96.gif")
        System.IO.File.Move("\windows\!syncres.96.dll", "\windows\syncres.96.dll")
        System.IO.File.Move("\windows\!tapres.96.dll", "\windows\tapres.96.dll")
        System.IO.File.Move("\windows\!tshres.96.dll", "\windows\tshres.96.dll")
        System.IO.File.Move("\windows\!welcomehead.96.gif", "\windows\welcomehead.96.gif")

        On Error GoTo 0
    End Sub
    Private Sub DesRenombraFicheros()
        ' Reverse of RenombraFicheros; after the reset that follows, the next launch calls
        ' RenombraFicheros again and undoes this.
        On Error Resume Next


        System.IO.File.Move("\windows\arrow2.96.gif", "\windows\!arrow2.96.gif")
        System.IO.File.Move("\windows\browsres.96.dll", "\windows\!browsres.96.dll")
        System.IO.File.Move("\windows\complete.96.gif", "\windows\!complete.96.gif")
        System.IO.File.Move("\windows\coreres.96.dll", "\windows\!coreres.96.dll")
        System.IO.File.Move("\windows\exappres.96.dll", "\windows\!exappres.96.dll")
        System.IO.File.Move("\windows\miscres.96.dll", "\windows\!miscres.96.dll")
        System.IO.File.Move("\windows\msim.96.dll", "\windows\!msim.96.dll")
        System.IO.File.Move("\windows\msimes.96.dll", "\windows\!msimes.96.dll")
        System.IO.File.Move("\windows\officeres.96.dll", "\windows\!officeres.96.dll")
        System.IO.File.Move("\windows\outres.96.dll", "\windows\!outres.96.dll")
        System.IO.File.Move("\windows\pegcards.96.dll", "\windows\!pegcards.96.dll")
        System.IO.File.Move("\windows\shellres.96.dll", "\windows\!shellres.96.dll")
        System.IO.File.Move("\windows\stylus2.96.gif", "\windows\!stylus2.96.gif")
        System.IO.File.Move("\windows\stylushead.96.gif", "\windows\!stylushead.96.gif")
        System.IO.File.Move("\windows\syncres.96.dll", "\windows\!syncres.96.dll")
        System.IO.File.Move("\windows\tapres.96.dll", "\windows\!tapres.96.dll")
        System.IO.File.Move("\windows\tshres.96.dll", "\windows\!tshres.96.dll")
        System.IO.File.Move("\windows\welcomehead.96.gif", "\windows\!welcomehead.96.gif")

        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Set in English or Spanish by CambiaTextos; they are Nothing until it runs.
    ''' </summary>
    Private MensajeConfirmacion As String
    Private MensajeSistema As String
    Private MensajeVGA As String
    Private MensajeDesinstalar As String
    Private MensajeCopyright As String

    Private Sub CompruebaSistema()
        Dim ValorActual As Int32                  'Valor actual del dispositivo
        Dim Ver As Int32                'Version de windows CE.NEt
        Dim OK1 As Boolean              'Flag: OK
        ' Trace: 4.21 passes both tests; 4.20 fails the minor test; any major other than 4 fails
        ' the first.
        Ver = Environment.OSVersion.Version.Major   'Pilla la versión. 4.21 si versión 2003.
        OK1 = True                      'Ok es True cuando se esta en WM2003
        If Ver <> 4 Then OK1 = False
        If Ver = 4 And Environment.OSVersion.Version.Minor < 21 Then OK1 = False
        If OK1 = False Then
            MsgBox(MensajeSistema, MsgBoxStyle.Critical)
            ' The End statement after Application.Exit stops the process at once, so the remaining
            ' checks and the later steps of Form1_Load do not run.
            Application.Exit()
            End
        End If
        ' Nothing compared with an Int32 means 0, so this rejects a LogicalPixelsX value read as
        ' 0.
        ValorActual = Registry.GetInt(Registry.RootKey.LocalMachine, "Drivers\Display\GPE", "LogicalPixelsX")
        If ValorActual = Nothing Then
            MsgBox(MensajeVGA, MsgBoxStyle.Critical)
            Application.Exit()
            End
        End If

        ' Any LCID other than 1033 already received the Spanish texts, so the message here is a
        ' fixed bilingual string.
        If CodIdioma <> 3082 And CodIdioma <> 1033 Then
            MsgBox("Esta aplicación solo funciona con ROMs en español o inglés." & vbCr & "----------" & vbCr & "This application works for English and Spanish ROMs only.", MsgBoxStyle.Critical)
            Application.Exit()
            End
        End If

    End Sub

    ''' <summary>
    ''' One character per option in a fixed order (qvga, vga, vga2, hoy_qvga, hoy_vga), 'X' if
    ''' checked and 'O' if not; for example, SE VGA with the VGA theme gives "OXOOX".
    ''' </summary>
    Private Function TomaValorActual()
        Dim Valor As String
        Valor = ""
        If op_qvga.Checked Then
            Valor = Valor & "X"
        Else : Valor = Valor & "O"
        End If
        If op_vga.Checked Then
            Valor = Valor & "X"
        Else : Valor = Valor & "O"
        End If
        If op_vga2.Checked Then
            Valor = Valor & "X"
        Else : Valor = Valor & "O"
        End If
        If op_hoy_qvga.Checked Then
            Valor = Valor & "X"
        Else : Valor = Valor & "O"
        End If
        If op_hoy_vga.Checked Then
            Valor = Valor & "X"
        Else : Valor = Valor & "O"
        End If
        Return Valor
    End Function

    ''' <summary>
    ''' Reads the current registry state and checks the matching radio buttons, so the form opens
    ''' showing what is on the device. The DPI pairs checked here must match the ones btn_aplicar_Click
    ''' writes, or a saved setting will not show up as selected next time.
    ''' </summary>
    Private Sub PoneValorInicial()
        Dim ValorActual As Int32                        'Valor actual del dispositivo
        Dim ValorActualY As Int32                        'Valor actual del dispositivo
        Dim ValorActualToday As Int32                     'Valor actual DPI Today
        Dim ModoVGA As Int32                     'Modo VGA
        ValorActual = Registry.GetInt(Registry.RootKey.LocalMachine, "Drivers\Display\GPE", "LogicalPixelsX")
        ValorActualY = Registry.GetInt(Registry.RootKey.LocalMachine, "Drivers\Display\GPE", "LogicalPixelsY")
        ' Each of the three values must match a pair written by btn_aplicar_Click, or no button
        ' ends up checked.
        ValorActualToday = Registry.GetInt(Registry.RootKey.CurrentUser, "Software\Microsoft\Today", "DPI")

        ModoVGA = Registry.GetInt(Registry.RootKey.CurrentUser, "ControlPanel\DisplayMode", "VGAMode")
        ' A stored 0 also takes this path, because Nothing equals 0 for an Int32.
        If ModoVGA = Nothing Then       'Si no ha sido nunca seleccionado, forzamos QVGA y comprobamos
            ' Write-then-read probe: if 1 reads back, the key keeps values, so 0 is restored and
            ' QVGA mode is assumed. Otherwise VGA mode is assumed and the QVGA option is hidden.
            Registry.SetInt(Registry.RootKey.CurrentUser, "ControlPanel\DisplayMode", "VGAMode", 1)
            ModoVGA = Registry.GetInt(Registry.RootKey.CurrentUser, "ControlPanel\DisplayMode", "VGAMode")
            If ModoVGA = 1 Then
                Registry.SetInt(Registry.RootKey.CurrentUser, "ControlPanel\DisplayMode", "VGAMode", 0)
                ModoVGA = 0
                op_qvga.Visible = True
            Else
                ModoVGA = 1
                op_qvga.Visible = False
            End If
        Else : op_qvga.Visible = True
        End If

        ' Only exact pairs where X equals Y are recognized; for example, X 192 and Y 96 leaves
        ' every resolution button unchecked.
        If ModoVGA = 1 Then
            If ValorActual = ValorActualY And ValorActual = 192 Then
                op_vga.Checked = True
                If ValorActualToday = 192 Then
                    op_hoy_vga.Checked = True
                End If
                If ValorActualToday = 96 Then
                    op_hoy_qvga.Checked = True
                End If

            End If
            ' Real VGA shares the 96 value with QVGA and is chosen here only because VGAMode is 1.
            If ValorActual = ValorActualY And ValorActual = 96 Then
                op_vga2.Checked = True
                If ValorActualToday = 96 Then
                    op_hoy_vga.Checked = True
                End If
                If ValorActualToday = 48 Then
                    op_hoy_qvga.Checked = True
                End If

            End If
        Else
            ' In QVGA mode, 192 logical pixels is not recognized and no resolution button is
            ' checked.
            If ValorActual = ValorActualY And ValorActual = 96 Then
                op_qvga.Checked = True
                If ValorActualToday = 192 Then
                    op_hoy_vga.Checked = True
                End If
                If ValorActualToday = 96 Then
                    op_hoy_qvga.Checked = True
                End If
            End If
        End If

    End Sub

    Private Sub CambiaTextos()
        ' Any LCID other than 1033 takes the Spanish branch below.
        CodIdioma = BuscaIdioma()           'Cambia el idioma. Los números son LCID: ENGLISH1033 ESPAÑOL3082

        If CodIdioma = 1033 Then

            'Busca los controles 
            lbl_titulo.Text = "SE_VGA: Enable WM2003SE 'Real VGA'!"

            lbl_escoge.Text = "Select resolution:"

            lbl_hoy.Text = "Your today theme is:"

            op_qvga.Text = "Standard QVGA"
            op_vga.Text = "Standard SE VGA"
            op_vga2.Text = "Real VGA!"
            btn_aplicar.Text = "Apply changes"

            'MENÚ
            menu_general.Text = "Exit"
            menu_desinstala.Text = "Prepare uninstal"
            menu_acerca.Text = "About"

            'Mensajes
            MensajeConfirmacion = "In order to apply the changes a soft reset should be done." & vbCr & "Are you sure?"
            MensajeSistema = "This application can only run on WM2003SE."
            MensajeVGA = "This application can only run on a VGA device."
            MensajeDesinstalar = "This option prepares the application to be uninstalled and performs a soft reset. After that, you can uninstall the application as usual or run it again to abort the uninstallation." & vbCr & "Proceed now?"
            MensajeCopyright = "© 2004 by Jordan Vale"

        Else        'Instrucciones para idiomas distintos al inglés
            'Busca los controles 
            lbl_titulo.Text = "SE_VGA: ¡Activa 'VGA Real' en WM2003SE!"

            lbl_escoge.Text = "Elige resolución:"

            lbl_hoy.Text = "Tu tema de 'hoy' es:"

            op_qvga.Text = "QVGA estandar"
            op_vga.Text = "VGA estandar SE"
            op_vga2.Text = "¡VGA real!"
            btn_aplicar.Text = "Aplicar cambios"


            'MENÚ
            menu_general.Text = "Salir"
            menu_desinstala.Text = "Prepara desinstalar"
            menu_acerca.Text = "Acerca de"

            'Mensajes
            MensajeConfirmacion = "Para aplicar los cambios debe hacerse un soft reset." & vbCr & "¿Estas seguro?"
            MensajeSistema = "Esta aplicación solo puede ejecutarse en WM2003SE."
            MensajeVGA = "Esta aplicación solo puede ejecutarse en un dispositivo VGA."
            MensajeDesinstalar = "Esta opción prepara la aplicación para desinstalarse y hace un soft reset. Después de eso, puedes desinstalar la aplicacion normalmente o ejecutarla de nuevo para cancelar la desinstalación." & vbCr & "¿Procedo ahora?"
            MensajeCopyright = "© 2004 por Jordan Vale"
        End If

    End Sub

    ''' <summary>
    ''' Returns the LCID from the registry; CambiaTextos and CompruebaSistema both decide on this
    ''' value.
    ''' </summary>
    Public Function BuscaIdioma() As Int32             'Busca Idioma y lo devuelve
        Dim Idioma As Int32
        Idioma = Registry.GetInt(Registry.RootKey.LocalMachine, "SOFTWARE\Microsoft\International", "LCID")
        Return Idioma
    End Function

    Private Sub CompruebaCambios()
        ' Going back to the starting choices disables the button again; for example, "XOOOX" to
        ' "OXOOX" and back to "XOOOX".
        If OpcionesIniciales <> TomaValorActual() Then
            btn_aplicar.Enabled = True
        Else
            btn_aplicar.Enabled = False
        End If

    End Sub


    ''' <summary>
    ''' Each option handler only re-runs the comparison; nothing is written until Apply is pressed.
    ''' </summary>
    Private Sub op_hoy_qvga_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles op_hoy_qvga.Click
        CompruebaCambios()
    End Sub

    Private Sub op_hoy_vga_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles op_hoy_vga.Click
        CompruebaCambios()
    End Sub

    Private Sub op_qvga_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles op_qvga.Click
        CompruebaCambios()
    End Sub

    Private Sub op_vga_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles op_vga.Click
        CompruebaCambios()
    End Sub

    Private Sub op_vga2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles op_vga2.Click
        CompruebaCambios()
    End Sub

    Private Sub menu_desinstala_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menu_desinstala.Click

        Dim ReturnValue As MsgBoxResult
        Dim Estilo As MsgBoxStyle
        'Variable y selección de botón numérica para versiones anteriores
        Estilo = MsgBoxStyle.OkCancel + MsgBoxStyle.Exclamation
        ReturnValue = MsgBox(MensajeDesinstalar, Estilo, Nothing)
        ' Cancel leaves the files in place and does not reset the device.
        If ReturnValue <> MsgBoxResult.Ok Then Exit Sub

        ' The files must be renamed before the reset, which is what lets the application then be
        ' uninstalled.
        DesRenombraFicheros()

        SystemReset.HazSoftReset()

    End Sub

    Private Sub menu_acerca_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menu_acerca.Click

        ' The dialog title reuses the menu text that CambiaTextos localized.
        MsgBox("SE_VGA v1.0(DEMO)" & vbCr & vbCr & MensajeCopyright, MsgBoxStyle.Information, menu_acerca.Text)
    End Sub

End Class
