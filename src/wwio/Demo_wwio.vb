' Demonstrates the port access workflow and turns each numeric status into a message box. Main
' calls UnLock_ first and decodes its status through Error_(). It then checks Existing_Driver and
' opens LPT1, Com1 and Lpt2 one after another through a single reused PORT_CONFIG. Data is written
' and read only on the LPT ports that opened successfully. Lock_ is called at the end. After each
' library call, Main reads Error_() again, so the status it reports always belongs to the most
' recent operation.
Imports System.Runtime.InteropServices

Namespace wwio
    Module Demo_wwio

#Region "Deklarace funkci"
#End Region

#Region "Nazvy struktur a enumu"
        ''' <summary>
        ''' Main passes this structure ByRef to OpenPort. The caller fills range and port
        ''' beforehand, and Main reads Type_Port, IRQ, DMA and adress only after OpenPort has
        ''' returned 0.
        ''' </summary>
        Public Structure PORT_CONFIG
            ''' <summary>
            ''' When DMA is -1, Main shows a "no DMA" message instead of a channel number.
            ''' </summary>
            Dim DMA As Integer       'Pokud je dma >=0 hovori to o DMA číslu, pokud je -1 pak funkce selhala.

            Dim IRQ As Integer      'Pokud je IRQ >=0 hovori to o IRQ číslu, pokud je -1 pak funkce selhala.

            ''' <summary>
            ''' Main shows a type message only for 2 and 4, so values 1 and 6 open the port without
            ''' any type message.
            ''' </summary>
            Dim Type_Port As Integer  '1=SPP, 2=EPP(SPP+EPP), 4=ECP(SPP+ECP), 6=EPP nebo ECP(SPP+EPP+ECP) , -1=neni vysledek funkce
            Dim adress As Integer     'Udava skutecnou adresu ve správném formátu, pokud adress == 0 pak funkce selhala

            ''' <summary>
            ''' Main sets range to 0 before every OpenPort call, so a value left over from an
            ''' earlier port never carries over.
            ''' </summary>
            Dim range As Integer      'Pokud je rozsah 0 ci 3 a range pozadovaného zarizení na vstupu funkce je 0, pak adress == Baze
            'Pokud je rozsah 0 a range pozadovaného zarizeni na vstupu funkce je 3, pak adress == Baze + 3
            'Po prevedení vysledne adresy je rozsah v tomto parametru vzdy nastaven na 0

            Dim port As String      'Pokud neni ve stavovem slovu chyba, pak funkce nevraci jinou hodnotu nez je ta co obdrzela na vstupu.
        End Structure 'Konfigrace portu jako vystupni tak vstupni strukturem

        ''' <summary>
        ''' Existing_Driver fills both fields. Main shows them only when Existing_Driver returns 1
        ''' and the UnLock status decoder also returned 1.
        ''' </summary>
        Private Structure strucEXISTING_DRIVER
            Dim DriverInstall As UInteger
            Dim DriverStart As UInteger
        End Structure 'Návratový parametr pro funkci Driver_Existing
#End Region

#Region "HLASENI Jedhotlivych funkci"

        ''' <summary>
        ''' Maps OpenPort result codes 1 through 5 to critical messages. Zero and any other code
        ''' show nothing. Only the port name is read from Port_Config.
        ''' </summary>
        Public Sub OpenPort_hlaseni(ByVal rnt As Integer, ByRef Port_Config As PORT_CONFIG, ByRef title As String)
            If rnt = 1 Then
                MsgBox("Parametr range Portu " & Port_Config.port & " je mimo dovolený rozsah!", MsgBoxStyle.Critical, title)
            ElseIf rnt = 2 Then
                MsgBox("Požadovaný port " & Port_Config.port & " neexistuje!", MsgBoxStyle.Critical, title)
            ElseIf rnt = 3 Then
                MsgBox("Parametr " & Port_Config.port & " není platné označení fyzického portu!", MsgBoxStyle.Critical, title)
            ElseIf rnt = 4 Then
                MsgBox("Je indikována chyba z předchozi činnosti funkce OpenPort", MsgBoxStyle.Critical, title)
            ElseIf rnt = 5 Then
                MsgBox("Před použitím funkce OpenPort prosim nejprve použijte funkci UnLock", MsgBoxStyle.Critical, title)
            End If
        End Sub

        ''' <summary>
        ''' Returns 1 for -1, 3, 12, 13, 183, 1072, 1073 and 1056. It returns 0 for 1, 2, 4, zero
        ''' and any unlisted code. Main combines this value with the Existing_Driver result to
        ''' decide whether to show the driver install and start codes.
        ''' </summary>
        Public Function Unlock_Hlaseni(ByVal rnt As Integer, ByRef title As String)
            Unlock_Hlaseni = 0
            Select Case rnt
                Case -1
                    MsgBox("Funkce UnLock selhala", MsgBoxStyle.Critical, title)
                    Unlock_Hlaseni = 1
                Case 1
                    MsgBox("Nelze najít soubor GiveIo.sys", MsgBoxStyle.Critical, title)
                Case 2
                    MsgBox("Nejde nainstalovat GiveIo.sys", MsgBoxStyle.Critical, title)
                Case 3
                    MsgBox("Nejde spustit GiveIo.sys", MsgBoxStyle.Critical, title)
                    Unlock_Hlaseni = 1
                Case 4
                    ' Code 4 means the service manager could not be opened. The message asks for
                    ' the Administrator execution level in UAC.
                    MsgBox("Nejde otevrit OpenSCManager" & Chr(13) & "V UAC nastavte execution level na reqire Administrator, toto se hlavne tika WinVista " & Chr(13), MsgBoxStyle.Critical, title)
                Case 12
                    MsgBox("Funkce DriverStárt hlasi: ERROR_FILE_NOT_FOUND" & Chr(13) & "toto je chyba funkce DriverStart, provedte restart pc a smazte v registrech retezec giveio", MsgBoxStyle.Critical, title)
                    Unlock_Hlaseni = 1
                Case 13
                    MsgBox("Funkce DriverStárt hlasi: ERROR_PATH_NOT_FOUND" & Chr(13) & "toto je chyba funkce DriverStart, provedte restart pc a smazte v registrech retezec giveio", MsgBoxStyle.Critical, title)
                    Unlock_Hlaseni = 1
                Case 183 ' vytvoření souboru selhalo, protože souboru s daným názvem již existuje
                    MsgBox("Nelze vytvořit soubor, který již existuje. Nejedna se o chybu ale o upozorněni, program muže pokračovat dále.", MsgBoxStyle.Critical, title)
                    Unlock_Hlaseni = 1
                Case 1072 'Služba již byla označena k odstranění.
                    MsgBox("Zadané zařízení je určeno na odstranění. Zkuste to znovu", MsgBoxStyle.Critical, title)
                    Unlock_Hlaseni = 1
                ' Codes 1073 and 1056 are reported as warnings that allow the program to continue,
                ' yet they still return 1 like the real failures.
                Case 1073
                    MsgBox("Zadaná služba již existuje. Nejedna se o chybu ale o upozorněni, program muže pokračovat dále.", MsgBoxStyle.Critical, title)
                    Unlock_Hlaseni = 1
                Case 1056
                    MsgBox("Instance této služby je již spuštěna. Nejedna se o chybu ale o upozorněni, program muže pokračovat dále.", MsgBoxStyle.Critical, title)
                    Unlock_Hlaseni = 1
            End Select
        End Function

        ''' <summary>
        ''' Shows a message only for status 1, 2 or 3. Main calls Error_() again after this to
        ''' decide whether to print the success message.
        ''' </summary>
        Public Sub WriteRead_Hlaseni(ByVal rnt As Integer, ByRef title As String)
            Select Case rnt
                Case 1
                    MsgBox("Zápis se neprovedl, nelze otevřít giveio.sys ovladač. Selhala funkce CreateFile, nebo jse neprovedli funkci UnLock()", MsgBoxStyle.Critical, title)
                Case 2
                    MsgBox("Zápis se neprovedl, je spatná adresa.", MsgBoxStyle.Critical, title)
                Case 3
                    MsgBox("Je indikovana chyba z predchozi cinnosti funkce OpenPort", MsgBoxStyle.Critical, title)
            End Select
        End Sub

#End Region

        ''' <summary>
        ''' Treats a nonzero Lock_ result as a bit field and prints its layout. For example, 33 is
        ''' binary 100001, so bit 0 (OpenSCManager failed) and bit 5 (Unlock not performed) are set.
        ''' </summary>
        Sub Lock_Hlaseni(ByVal rnt As Integer, ByRef title As String)
            If rnt <> 0 Then
                MsgBox("Když navratová hodnta není nula neznamená že se něco pokazilo" & Chr(13) &
                       "Hodnotu " & rnt & " je potreba analizovat na binarní urovni:" & Chr(13) &
                       "typedef struct {//Registr provedeni funkci pri ukoncovani prace s ovladacem giveio.sys" & Chr(13) &
                       "unsigned r_OpenSCManager : 1; /*bit 0 -->  hodnota je true, kdyz nelze uspešně použít funkci OpenSCManager */" & Chr(13) &
                       "unsigned r_DriverStop : 1; /*bit 1 -->  hodnota je true, když nelze zastavit giveio.sys ovladač (nejaký další program ho používá) */" & Chr(13) &
                       "unsigned r_DriverRemove : 1; /*bit 2 -->  hodnota je true, když nelze odstranit giveio.sys ovladač (nejaký další program ho používá) */" & Chr(13) &
                       "unsigned r_RegDeleteKey : 1; /*bit 3 -->  hodnota je true, když nelze uklidit systemové registry */" & Chr(13) &
                       "unsigned r_Existing_Driver : 1; /*bit 4 -->  hodnota je true, když selhala funkce Existing_Driver */" & Chr(13) &
                       "unsigned r_UnLock : 1; /*bit 5 -->  hodnota je true, když není provedena funkce Unlock */" & Chr(13) &
                       "unsigned r_Lock : 1; /*bit 6 -->  hodnota je true, když už jednou jste použily funkci Lock */" & Chr(13) &
                       "}RETURN_CODE;" & Chr(13), MsgBoxStyle.Information, title)
            End If
        End Sub

        ''' <summary>
        ''' Holds the same seven flags that Lock_Hlaseni describes as bits 0 to 6, but as separate
        ''' Booleans. Main passes it to Lock_.
        ''' </summary>
        Private Structure RETURN_CODE
            Public r_OpenSCManager As Boolean  'bit 0 -->  hodnota je true, kdyz nelze uspešně použít funkci OpenSCManager 
            Public r_DriverStop As Boolean  'bit 1 -->  hodnota je true, když nelze zastavit giveio.sys ovladač (nejaký další program ho používá) 
            Public r_DriverRemove As Boolean  'bit 2 -->  hodnota je true, když nelze odstranit giveio.sys ovladač (nejaký další program ho používá) 
            Public r_RegDeleteKey As Boolean  'bit 3 -->  hodnota je true, když nelze uklidit systemové registry 
            Public r_Existing_Driver As Boolean  'bit 4 -->  hodnota je true, když selhala funkce Existing_Driver 
            Public r_UnLock As Boolean  'bit 5 -->  hodnota je true, když není provedena funkce Unlock 
            Public r_Lock As Boolean  'bit 6 -->  hodnota je true, když už jednou jste použily funkci Lock 
        End Structure 'Navratovy parametr funkce Lock_

        ''' <summary>
        ''' Runs the whole sequence once. Each step depends on the status of the one before it, and
        ''' the message helpers only display text without changing the flow.
        ''' </summary>
        Sub Main()
            Dim adr As Integer
            Dim data As Integer
            Dim driver As strucEXISTING_DRIVER
            Dim rnt As Integer
            Dim KONFIG As PORT_CONFIG

            ' The first request asks for LPT1 with range 0.
            KONFIG.range = 0
            KONFIG.port = "LPT1"

            Dim rnt0 As Integer
            Dim rnt1 As Integer
            Dim title As String = "Demo WwIo.Dll"

            ' UnLock_ must come first, because OpenPort reports code 5 when it has not been
            ' called. Error_() is decoded right after it, before Existing_Driver.
            rnt = UnLock_()
            rnt0 = Unlock_Hlaseni(Error_(), title)
            rnt1 = Existing_Driver(driver)

            Dim rnt2 As RETURN_CODE
            ' All port work and the final Lock_ run only when UnLock_ returned 0, so a failed
            ' unlock ends Main without any further calls.
            If rnt = 0 Then
                If rnt1 = 1 AndAlso rnt0 = 1 Then
                    MsgBox("Zde se podivejte do MSDN libraty na funkci CreateService ktera vrátila tuto hodnotu:" & driver.DriverInstall, MsgBoxStyle.Information, title)
                    MsgBox("Zde se podivejte do MSDN libraty na funkci StartService ktera vrátila tuto hodnotu:" & driver.DriverStart, MsgBoxStyle.Information, title)
                End If

                If rnt = 0 Then
                    ' A result of 0 means KONFIG has been filled. Anything else is reported and
                    ' the LPT1 block is skipped, but Main still goes on to Com1.
                    rnt0 = OpenPort(KONFIG)
                    OpenPort_hlaseni(rnt0, KONFIG, title)
                    If rnt0 = 0 Then
                        ' Write_Data returns the address it used, and that address is kept in adr
                        ' for the read message further down.
                        data = 1 : adr = Write_Data(data) : WriteRead_Hlaseni(Error_(), title)
                        If Error_() = 0 Then
                            MsgBox("Hodnotu: $" & Hex(data) & " jsem zapsal na adresu: $" & Hex(adr), MsgBoxStyle.Information, title)
                        End If
                        rnt0 = KONFIG.Type_Port
                        If rnt0 <> -1 Then
                            If rnt0 = 2 Then MsgBox("Port " & KONFIG.port & " je typu SPP nebo EPP.", MsgBoxStyle.Information, title)
                            If rnt0 = 4 Then MsgBox("Port " & KONFIG.port & " je typu ECP.", MsgBoxStyle.Information, title)
                        End If

                        rnt0 = KONFIG.IRQ
                        If rnt0 <> -1 Then
                            ' Hex formats the number, so IRQ 7 shows as "7" and IRQ 10 shows as
                            ' "A".
                            MsgBox("Port " & KONFIG.port & " používá IRQ číslo: " & Hex(rnt0), MsgBoxStyle.Information, title)
                        End If

                        rnt0 = KONFIG.DMA
                        If rnt0 <> -1 Then
                            MsgBox("Port " & KONFIG.port & " používá DMA číslo: " & Hex(rnt0), MsgBoxStyle.Information, title)
                        Else
                            MsgBox("Port " & KONFIG.port & " je typu SPP nebo EPP a tudiz neexistuje DMA!!!", MsgBoxStyle.Information, title)
                        End If

                        ' rnt now holds the byte that was read. The status of that read comes from
                        ' the Error_() call made right after it.
                        rnt = Read_Data() : WriteRead_Hlaseni(Error_(), title)
                        If Error_() = 0 Then MsgBox("Z požadované adresy ($" & Hex(adr) & ") jsem přečetl hodnotu: $" & Hex(rnt), MsgBoxStyle.Information, title)
                    End If

                    ' KONFIG is reused for Com1, and only the address is shown. No data is written
                    ' to or read from this port.
                    KONFIG.range = 0
                    KONFIG.port = "Com1"
                    rnt0 = OpenPort(KONFIG)
                    OpenPort_hlaseni(rnt0, KONFIG, title)
                    If rnt0 = 0 Then
                        MsgBox("Port " & KONFIG.port & " má adresu: $" & Hex(KONFIG.adress), MsgBoxStyle.Information, title)
                    End If

                    KONFIG.range = 0
                    ' Lpt2 gets the full write and read cycle. The value 255 appears as $FF in the
                    ' message.
                    KONFIG.port = "Lpt2"
                    rnt0 = OpenPort(KONFIG)
                    OpenPort_hlaseni(rnt0, KONFIG, title)
                    If rnt0 = 0 Then
                        MsgBox("Port " & KONFIG.port & " má adresu: $" & Hex(KONFIG.adress), MsgBoxStyle.Information, title)

                        data = 255
                        adr = Write_Data(data)
                        WriteRead_Hlaseni(Error_(), title)
                        If Error_() = 0 Then
                            MsgBox("Hodnotu: $" & Hex(data) & " jsem zapsal na adresu: $" & Hex(adr), MsgBoxStyle.Information, title)
                        End If

                        rnt = Read_Data()
                        WriteRead_Hlaseni(Error_(), title)
                        If Error_() = 0 Then
                            MsgBox("Z požadované adresy (" & adr & "+ Base0) jsem přečetl hodnotu: $" & Hex(rnt), MsgBoxStyle.Information, title)
                        End If
                    End If

                    ' Lock_ is reached whether or not the individual ports opened, as long as the
                    ' unlock succeeded. Its result goes straight to Lock_Hlaseni, which stays
                    ' silent for 0.
                    rnt = Lock_(rnt2)
                    Lock_Hlaseni(rnt, title)
                End If
            End If
        End Sub
    End Module
End Namespace
