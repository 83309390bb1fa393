Imports System
Imports System.Management

''' <summary>
''' Service that launches manager.jar with java.exe, checks for it once a minute and starts it again
''' once it has been missing past a deadline. On stop it runs stopprocessus.jar.
''' </summary>
Public Class MonService
    Inherits System.ServiceProcess.ServiceBase

    Private components As System.ComponentModel.IContainer

    Public vIs64BitsOS As Boolean
    Public oTimer As System.Threading.Timer
    ''' <summary>
    ''' Deadline after which a missing manager.jar is started again. OnStart sets it, and every tick
    ''' that sees the process or restarts it moves it forward. It is read and written from timer
    ''' threads.
    ''' </summary>
    Public vDateHeureProchaineFois As Date
    Public vBoolTimerTmp1 As Boolean
    Public vChaineDemarrageManager1 As String
    Public vChaineDemarrageManager2 As String
    ''' <summary>
    ''' Minutes added to Now to get the deadline; OnStart sets it to 2.
    ''' </summary>
    Public vIntervaleRelanceProcess As Integer

    ''' <summary>
    ''' With Auto the marshaller picks the Unicode or ANSI entry point; cchBuffer is the buffer size
    ''' in characters.
    ''' </summary>
    Private Declare Auto Function GetShortPathName Lib "kernel32" ( _
      ByVal lpszLongPath As String, _
      ByVal lpszShortPath As System.Text.StringBuilder, _
      ByVal cchBuffer As Integer) As Integer

    ' Récuperation du chemin 8.3 du lancement de l'EXE, permet de poursuivre... 

    Public Sub New()
        MyBase.New()

        InitializeComponent()
        Me.ServiceName = "vtp-manager"
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)   ' Libérez ServiceBase.
    End Sub

    <MTAThread()> _
    Shared Sub Main()
        Dim es() As System.ServiceProcess.ServiceBase

        ' Un seul service est exécuté par processus.
        ' REMARQUE : pour plus d'informations, visitez  http://go.microsoft.com/fwlink/?LinkId=39288
        es = New System.ServiceProcess.ServiceBase() {New MonService}

        ' Indique au Gestionnaire des services de charger le service. 
        System.ServiceProcess.ServiceBase.Run(es)
    End Sub


    ' REMARQUE : la procédure suivante est requise par Visual Basic
    ' Elle peut être modifiée à l'aide de Visual Basic.  
    ' Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ServiceName = "vtp-manager"
    End Sub

    ' Procedure en relation avec le lancement du travail du service sheduler.

    Private Sub OnTimedEvent(ByVal state As Object)
        ' Any error in a tick moves on to the next statement, so nothing is thrown on the timer
        ' thread.
        On Error Resume Next
        ' True as soon as one process with -jar and manager.jar on its command line exists. A
        ' failed WMI query also gives False.
        vBoolTimerTmp1 = CheckingProcess()

        ' Si le process manager.jar tourne, on qu'il est "up", cela veut dire
        ' qu'il a été démarré par le service 
        ' Et que trouvé avec le CheckingProcess, on recalcule la date et l'heure de la prochaine
        ' vérification de relancement du serveur. La date prochaine fois est recalculée avec la date et l'heure en cours

        If vBoolTimerTmp1 Then
            ' Seeing the process pushes the deadline, so a restart needs it missing for at least
            ' the interval. Example: seen at 10:00 with interval 2, a process missing at 10:01 is
            ' left alone and restarted on the first tick at or after 10:02.
            vDateHeureProchaineFois = DateAdd(DateInterval.Minute, vIntervaleRelanceProcess, Now)
        Else
            ' Par contre, si le process JAVA n'a pas été trouvé, on teste si la date / heure de prochaine fois est comprise
            ' Et s'il requiert un re-démarrage par le service... C'est pour re-démarrer une seule fois car en cas de contention.
            ' Le programme manager.jar peut être reste inaccessible sans avoir de message d'erreur...

            If Now >= vDateHeureProchaineFois Then
                EventLog.WriteEntry(Me.ServiceName, "Redemarrage vtp-manager : " & vDateHeureProchaineFois, EventLogEntryType.Information, 15)

                ' Avant de faire le démarrage de java par le service, on change de date / de heure prochaine fois
                ' Si jamais le traitement durait plus d'une minute (50 secondes), le deuxième thread timer pourrait relancer le module
                ' de démarrage de process. Ce qui entraînerait un bug indésitable.

                vDateHeureProchaineFois = DateAdd(DateInterval.Minute, vIntervaleRelanceProcess, Now)

                ' on relance manager en asynchrone
                ' Whatever Start returns, the deadline has already moved, so the next attempt
                ' comes one interval later at the earliest.
                DemarrageProcessManager()
            End If
        End If
    End Sub

    ' Procedure de démarrage du process : manager.jar et qui va être lancé dans le thread temporaire (pas le thread de création)

    Private Function DemarrageProcessManager() As Boolean

        ' Starts java.exe with the two strings built in OnStart, which must be set first, then
        ' waits 5 s on the calling thread. Returns what Process.Start returned.
        Dim vProcess As System.Diagnostics.Process = New System.Diagnostics.Process()
        Dim vBoolResultDemarre As Boolean = False

        vProcess.StartInfo.FileName = vChaineDemarrageManager1
        vProcess.StartInfo.Arguments = vChaineDemarrageManager2
        ' True only means java.exe was launched; whether manager.jar stays up is seen by
        ' CheckingProcess on later ticks.
        vBoolResultDemarre = vProcess.Start()

        vProcess.Dispose()
        ' When called from a timer tick this blocks that pool thread for 5 s.
        FairePause(5000)

        Return vBoolResultDemarre

    End Function


    ' Les actions du service sont exécutées ici. 
    Protected Overrides Sub OnStart(ByVal args() As String)

        Try

            ' Used both for the first deadline below and for every later push.
            vIntervaleRelanceProcess = 2

            vIs64BitsOS = False
            ' Must run before the Chargement functions, which choose the registry key from it.
            vIs64BitsOS = Verif64Bits()

            ' **** Ajout de deux lignes pour le rafraichissement des process toutes les x minutes **** 

            Dim TimerCallback As System.Threading.TimerCallback
            TimerCallback = New System.Threading.TimerCallback(AddressOf OnTimedEvent)
            ' First tick after 60 s, then every 60 s on a pool thread. The deadline set just after
            ' is 2 minutes away, so the first tick never restarts anything. Holding the timer in a
            ' field keeps it alive.
            oTimer = New System.Threading.Timer(TimerCallback, Nothing, 60000, 60000)

            ' Calcul de la date / heeure de prochaine fois...
            vDateHeureProchaineFois = DateAdd(DateInterval.Minute, vIntervaleRelanceProcess, Now)

            ' Déclaration / Identification des variables

            Dim vVTPClassesPath As String
            Dim vVTPManagerPath As String
            Dim vVTPPostgrePath As String
            Dim vRequiertArret As Boolean
            Dim vChaineDemarrage1 As String
            Dim vRetourResultat As Boolean

            ' Collects a failure from any of the three lookups, so all three paths are still
            ' logged before stopping.
            vRequiertArret = False

            ' 1°) Prendre le chemin du Registre de Windows pour les différents : 
            ' Le répertoire jre pour le lancement de java.exe

            vVTPClassesPath = ChargementJRE()
            If vVTPClassesPath = "" Then
                vRequiertArret = True
            End If

            ' 2°) Emplacement de postgre - pour paramétrer la connection

            vVTPPostgrePath = ChargementPOSTGRE()
            If vVTPPostgrePath = "" Then
                vRequiertArret = True
            End If

            ' 3°) Avoir emplacement du manager.jar 

            vVTPManagerPath = ChargementVTPMANAGER()
            If vVTPManagerPath = "" Then
                vRequiertArret = True
            End If

            vChaineDemarrage1 = " - JRE : " & vVTPClassesPath
            vChaineDemarrage1 = vChaineDemarrage1 & vbNewLine & " - POSTGRE : " & vVTPPostgrePath
            vChaineDemarrage1 = vChaineDemarrage1 & vbNewLine & " - MANAGER : " & vVTPManagerPath

            ' A - Test si l'un des process n'a pas pu être trouvé, on provoque une erreur et on quitte le programme

            If vRequiertArret Then
                vChaineDemarrage1 = "Impossible de démarrer manager.jar, un ou plusieurs chemins sont manquants ou incorrects." & vbNewLine & vbNewLine & vChaineDemarrage1

                ' End below ends the whole process at once, so nothing after it in OnStart runs.
                EventLog.WriteEntry(Me.ServiceName, vChaineDemarrage1, EventLogEntryType.Error, 15)

                End
            End If

            ' Si on est là c'est qu'on a trouvé tous les chemins

            vChaineDemarrageManager1 = vVTPClassesPath & "\bin\java.exe"
            ' Arguments in order: jar, manager folder, JRE bin folder, PostgreSQL bin folder, each
            ' quoted so that a folder may hold spaces. With manager C:\m, JRE C:\j and PostgreSQL C:\p
            ' this gives -jar "C:\m\manager.jar" "C:\m" "C:\j\bin\\" "C:\p\bin". Before a closing
            ' quote "\\" is read as one backslash, so java gets C:\j\bin\.
            vChaineDemarrageManager2 = "-jar """ & vVTPManagerPath & "\manager.jar"" """ & vVTPManagerPath & """ """ & vVTPClassesPath & "\bin\\"" """ & vVTPPostgrePath & """"

            ' 4) Démarrage du process dans le thread principal

            vRetourResultat = DemarrageProcessManager()

            ' Together with the 5 s inside DemarrageProcessManager, OnStart waits about 10 s
            ' before it logs the outcome.
            vChaineDemarrage1 = vChaineDemarrage1 & vbNewLine & vbNewLine & "Commande utilisée : " & vChaineDemarrageManager1 & " " & vChaineDemarrageManager2

            ' ------------ Faire une pause de 5 secondes minimum pour permettre lancement -------------

            FairePause(5000)

            ' ------------ Reprise du travail du service -------------

            If vRetourResultat Then
                vChaineDemarrage1 = "Le démarrage de manager.jar a été effectué et a réussi." & vbNewLine & vbNewLine & vChaineDemarrage1
                EventLog.WriteEntry(Me.ServiceName, vChaineDemarrage1, EventLogEntryType.Information, 15)
            Else
                vChaineDemarrage1 = "Le démarrage de manager.jar a été effectué mais a échoué." & vbNewLine & vbNewLine & vChaineDemarrage1
                EventLog.WriteEntry(Me.ServiceName, vChaineDemarrage1, EventLogEntryType.Error, 15)

                End
            End If

        Finally

        End Try

    End Sub

    ' Procedure de vérification de la mort subite de java.exe 

    Private Function CheckingProcess() As Boolean

        ' If the WMI query throws, vBoolTrouve stays False and the process counts as missing.
        On Error Resume Next

        ' Matches any process whose command line contains both "-jar" and "manager.jar", whoever
        ' started it.
        Dim search As Management.ManagementObjectSearcher
        Dim instance As Management.ManagementObject
        Dim vBoolTrouve As Boolean = False

        ' On chercher à déterminer si le process manager.jar tourne ou non sur la machine 
        ' automatiquement ce qui exclut le cas d'un démarrage manuel du serveur.

        search = New ManagementObjectSearcher( _
         "SELECT * FROM Win32_Process WHERE CommandLine LIKE '%-jar%' AND CommandLine LIKE '%manager.jar%'")

        ' Only existence matters, so the loop stops at the first hit.
        Dim vResultats As ManagementObjectCollection = search.Get()
        For Each instance In vResultats
            vBoolTrouve = True
            Exit For
        Next

        vResultats.Dispose()
        search.Dispose()
        search = Nothing
        Return vBoolTrouve

    End Function

    Protected Overrides Sub OnStop()

        Try

            ' Determiner si le service est toujours en activité ----------------

            Dim process2 As System.Diagnostics.Process = New System.Diagnostics.Process()

            Dim vVTPClassesPath As String
            Dim vVTPManagerPath As String
            Dim vRequiertArret As Boolean
            Dim vRetourResultatDemarre As Boolean
            Dim vRetourResultatArret As Boolean
            Dim vChaineDemarrage1 As String

            vRequiertArret = False

            vIs64BitsOS = False
            ' OnStop reads the registry again instead of reusing the values from OnStart; the
            ' PostgreSQL path is not needed for the stop command.
            vIs64BitsOS = Verif64Bits()

            ' 1°) Prendre le chemin du Registre de Windows pour avoir l'emplacement du répertoire jre 

            vVTPClassesPath = ChargementJRE()

            If vVTPClassesPath = "" Then
                vRequiertArret = True
            End If

            ' 2°) Prendre le chemin du Registre de Windows pour avoir l'emplacement du manager.jar 

            vVTPManagerPath = ChargementVTPMANAGER()

            If vVTPManagerPath = "" Then
                vRequiertArret = True
            End If

            vChaineDemarrage1 = " - JRE : " & vVTPClassesPath
            vChaineDemarrage1 = vChaineDemarrage1 & vbNewLine & " - MANAGER : " & vVTPManagerPath

            ' on teste si l'un des process n'a pas pu être trouvé, on provoque une erreur et on quitte le programme

            If vRequiertArret Then
                vChaineDemarrage1 = "Impossible  d'arrêter les process, un ou plusieurs chemins sont manquants ou incorrects." & vbNewLine & vbNewLine & vChaineDemarrage1

                EventLog.WriteEntry(Me.ServiceName, vChaineDemarrage1, EventLogEntryType.Error, 15)
                End
            End If

            ' Si on est là c'est qu'on a trouvé tous les chemins

            process2.StartInfo.FileName = vVTPClassesPath & "\bin\java.exe"
            ' Example: manager folder C:\m gives -jar "C:\m\stopprocessus.jar".
            process2.StartInfo.Arguments = "-jar """ & vVTPManagerPath & "\stopprocessus.jar"""

            vChaineDemarrage1 = vChaineDemarrage1 & vbNewLine & vbNewLine & "Commande utilisée : " & process2.StartInfo.FileName & " " & process2.StartInfo.Arguments

            ' 3°) Démarrage du process

            ' normalement vVTPManagerPath contient : C:\evbevel-vtp\manager

            Dim vCompteur01 As Byte

            ' The stop command runs twice, 2 s apart, about 4 s in all. Only the result of the
            ' first Start decides the logged outcome.
            For vCompteur01 = 1 To 2
                vRetourResultatArret = process2.Start()

                If vCompteur01 = 1 Then
                    vRetourResultatDemarre = vRetourResultatArret
                End If

                ' ------------ Faire une pause de 2 secondes minimum pour permettre arret ---------

                FairePause(2000)
            Next

            ' ------------ Reprise du travail du service -------------

            If vRetourResultatDemarre Then
                vChaineDemarrage1 = "L'arrêt de manager.jar a été effectué et a réussi." & vbNewLine & vbNewLine & vChaineDemarrage1

                EventLog.WriteEntry(Me.ServiceName, vChaineDemarrage1, EventLogEntryType.Information, 15)
            Else
                vChaineDemarrage1 = "L'arrêt de manager.jar a été effectué mais a échoué." & vbNewLine & vbNewLine & vChaineDemarrage1

                EventLog.WriteEntry(Me.ServiceName, vChaineDemarrage1, EventLogEntryType.Error, 15)
                End
            End If

        Finally

        End Try

    End Sub

    ' Procedure de localisation de JRE

    Private Function ChargementJRE() As String

        ' Returns the jre-chemin value when it names an existing folder, else "". On 64-bit
        ' Windows the Wow6432Node key is tried first, then the plain SOFTWARE key; on 32-bit only
        ' the plain one. Every call writes its trace to the event log.
        Dim vCleRegistre As Microsoft.Win32.RegistryKey
        Dim vCompteur01 As Integer
        Dim vKeyObjet As Object
        Dim vCheminAcces As String
        Dim vClePrincipale As String
        Dim vStringDebugVTP As String

        vStringDebugVTP = "Arrêt/Démarrage de VTP-MANAGER" & vbNewLine
        vStringDebugVTP = vStringDebugVTP & "-> localisation de JRE"
        vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> environnement 64 bits : " & vIs64BitsOS

        vCheminAcces = ""

        ' ** Clé principale 

        For vCompteur01 = 1 To 2

            vClePrincipale = ""

            If vCompteur01 = 1 Then
                If vIs64BitsOS Then
                    vClePrincipale = "SOFTWARE\Wow6432Node\evbevel-vtp"
                Else
                    ' Jumping the counter to 2 makes this pass read the plain key and ends the
                    ' loop after it.
                    vCompteur01 = 2
                End If
            End If

            If vCompteur01 = 2 Then
                vClePrincipale = "SOFTWARE\evbevel-vtp"
            End If

            ' **** Lecture de la clé principale ****

            vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> lecture de la clé 1 : " & vClePrincipale
            ' From a 64-bit process LocalMachine is the 64-bit view, so the Wow6432Node path is
            ' how the 32-bit entries are read.
            vCleRegistre = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(vClePrincipale)

            ' **** Executable - Si elle n'existe pas... ****

            If vCleRegistre Is Nothing Then
                vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> la clé 1 n'existe pas"
                vCheminAcces = ""
            Else

                ' **** Sinon lecture de ** jre ****

                vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> la clé 1 existe"

                Dim vClefSecondaire As String

                vClefSecondaire = "jre-chemin"
                vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> lecture de la clé 2 : " & vClefSecondaire

                ' **** Lecture de la clé secondaire ** jre-chemin **** 

                vKeyObjet = vCleRegistre.GetValue(vClefSecondaire)
                vCleRegistre.Close()

                ' **** si elle n'existe pas, vCheminAcces reste vide ****

                If vKeyObjet = "" Then
                    ' Reached both when the value is missing, because GetValue gives Nothing and
                    ' that compares equal to "", and when it is empty.
                    vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> la clé 2 n'existe pas"
                    vCheminAcces = ""
                Else

                    ' ** Début du travail d'obtention du répertoire - jre-chemin ** ----------------

                    vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> la clé 2 existe et contient : " & CStr(vKeyObjet)

                    Dim vTmpSituation1 As String

                    vTmpSituation1 = CStr(vKeyObjet)

                    vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> test de la présence du répertoire " & vTmpSituation1

                    If System.IO.Directory.Exists(vTmpSituation1) = False Then
                        vCheminAcces = ""
                        vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> résultat du test : le répertoire n'existe pas"

                        EventLog.WriteEntry(Me.ServiceName, vStringDebugVTP, EventLogEntryType.Information, 15)
                    Else
                        vCheminAcces = vTmpSituation1
                        vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> résultat du test : le répertoire existe"

                        EventLog.WriteEntry(Me.ServiceName, vStringDebugVTP, EventLogEntryType.Information, 15)

                        ' The first existing folder wins; a failed check in the first pass still
                        ' lets the second pass try.
                        Return vCheminAcces
                    End If
                End If
            End If

        Next

        EventLog.WriteEntry(Me.ServiceName, vStringDebugVTP, EventLogEntryType.Information, 15)
        Return vCheminAcces

    End Function

    ' Procedure de localisation de postgre

    Private Function ChargementPOSTGRE() As String

        ' Same lookup as ChargementJRE for postgre-chemin, except that \bin is appended before the
        ' folder test and is part of the result: a stored C:\p gives C:\p\bin.
        Dim vCleRegistre As Microsoft.Win32.RegistryKey
        Dim vCompteur01 As Integer
        Dim vKeyObjet As Object
        Dim vCheminAcces As String
        Dim vClePrincipale As String
        Dim vStringDebugVTP As String

        vStringDebugVTP = "Arrêt/Démarrage de VTP-MANAGER" & vbNewLine
        vStringDebugVTP = vStringDebugVTP & "-> localisation de POSTGRE"
        vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> environnement 64 bits : " & vIs64BitsOS

        vCheminAcces = ""

        ' ** Clé principale

        For vCompteur01 = 1 To 2

            vClePrincipale = ""

            If vCompteur01 = 1 Then
                If vIs64BitsOS Then
                    vClePrincipale = "SOFTWARE\Wow6432Node\evbevel-vtp"
                Else
                    vCompteur01 = 2
                End If
            End If

            If vCompteur01 = 2 Then
                vClePrincipale = "SOFTWARE\evbevel-vtp"
            End If

            ' **** Lecture de la clé principale **** ------------------------------------------

            vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> lecture de la clé 1 : " & vClePrincipale
            vCleRegistre = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(vClePrincipale)

            ' **** Executable - Si elle n'existe pas... ****

            If vCleRegistre Is Nothing Then
                vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> la clé 1 n'existe pas"
                vCheminAcces = ""
            Else

                ' **** Sinon lecture de ** postgre **** --------------------------------------

                vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> la clé 1 existe"

                Dim vClefSecondaire As String

                vClefSecondaire = "postgre-chemin"
                vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> lecture de la clé 2 : " & vClefSecondaire

                ' **** Lecture de la clé secondaire ** postgre-chemin **** 

                vKeyObjet = vCleRegistre.GetValue(vClefSecondaire)
                vCleRegistre.Close()

                ' **** si elle n'existe pas, vCheminAcces reste vide ****

                If vKeyObjet = "" Then
                    vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> la clé 2 n'existe pas"
                    vCheminAcces = ""
                Else

                    ' ** Début du travail d'obtention du répertoire - postgre-chemin/bin ** ----------------

                    vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> la clé 2 existe et contient : " & CStr(vKeyObjet)

                    Dim vTmpSituation1 As String

                    vTmpSituation1 = CStr(vKeyObjet) & "\bin"

                    vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> test de la présence du répertoire " & vTmpSituation1

                    If System.IO.Directory.Exists(vTmpSituation1) = False Then
                        vCheminAcces = ""
                        vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> résultat du test : le répertoire n'existe pas"

                        EventLog.WriteEntry(Me.ServiceName, vStringDebugVTP, EventLogEntryType.Information, 15)
                    Else
                        vCheminAcces = vTmpSituation1
                        vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> résultat du test : le répertoire existe"

                        EventLog.WriteEntry(Me.ServiceName, vStringDebugVTP, EventLogEntryType.Information, 15)

                        Return vCheminAcces
                    End If
                End If
            End If

        Next

        EventLog.WriteEntry(Me.ServiceName, vStringDebugVTP, EventLogEntryType.Information, 15)
        Return vCheminAcces

    End Function

    ' Procedure de localisation de vtp-manager

    Private Function ChargementVTPMANAGER() As String

        ' Same lookup as ChargementJRE for vtp-chemin; the value is returned as stored.
        Dim vCleRegistre As Microsoft.Win32.RegistryKey
        Dim vCompteur01 As Integer
        Dim vKeyObjet As Object
        Dim vCheminAcces As String
        Dim vClePrincipale As String
        Dim vStringDebugVTP As String

        vStringDebugVTP = "Arrêt/Démarrage de VTP-MANAGER" & vbNewLine
        vStringDebugVTP = vStringDebugVTP & "-> localisation de VTP-MANAGER"
        vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> environnement 64 bits : " & vIs64BitsOS

        vCheminAcces = ""

        ' ** Clé principale

        For vCompteur01 = 1 To 2

            vClePrincipale = ""

            If vCompteur01 = 1 Then
                If vIs64BitsOS Then
                    vClePrincipale = "SOFTWARE\Wow6432Node\evbevel-vtp"
                Else
                    vCompteur01 = 2
                End If
            End If

            If vCompteur01 = 2 Then
                vClePrincipale = "SOFTWARE\evbevel-vtp"
            End If

            ' **** Lecture de la clé principale **** 

            vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> lecture de la clé 1 : " & vClePrincipale
            vCleRegistre = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(vClePrincipale)

            ' **** Executable - Si elle n'existe pas... ****

            If vCleRegistre Is Nothing Then
                vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> la clé 1 n'existe pas"
                vCheminAcces = ""
            Else

                ' **** Sinon lecture de ** vtp-chemin **** 

                vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> la clé 1 existe"

                Dim vClefSecondaire As String

                vClefSecondaire = "vtp-chemin"
                vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> lecture de la clé 2 : " & vClefSecondaire

                ' **** Lecture de la clé secondaire ** vtp-chemin **** 

                vKeyObjet = vCleRegistre.GetValue(vClefSecondaire)
                vCleRegistre.Close()

                ' **** si elle n'existe pas, vCheminAcces reste vide ****

                If vKeyObjet = "" Then
                    vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> la clé 2 n'existe pas"
                    vCheminAcces = ""
                Else

                    ' ** Début du travail d'obtention du répertoire - vtp-chemin ** ----------------

                    vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> la clé 2 existe et contient : " & CStr(vKeyObjet)

                    Dim vTmpSituation1 As String

                    vTmpSituation1 = CStr(vKeyObjet)

                    vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> test de la présence du répertoire " & vTmpSituation1

                    If System.IO.Directory.Exists(vTmpSituation1) = False Then
                        vCheminAcces = ""

                        vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> résultat du test : le répertoire n'existe pas"

                        EventLog.WriteEntry(Me.ServiceName, vStringDebugVTP, EventLogEntryType.Information, 15)
                    Else
                        vCheminAcces = vTmpSituation1

                        vStringDebugVTP = vStringDebugVTP & vbNewLine & "-> résultat du test : le répertoire existe"

                        EventLog.WriteEntry(Me.ServiceName, vStringDebugVTP, EventLogEntryType.Information, 15)

                        Return vCheminAcces
                    End If

                End If
            End If

        Next

        EventLog.WriteEntry(Me.ServiceName, vStringDebugVTP, EventLogEntryType.Information, 15)
        Return vCheminAcces

    End Function

    ' Procedure interne pour faire une pause avant de poursuivre le traitement...

    Private Sub FairePause(ByVal vDureeMillisecondes As Double)

        Dim vParamHD1 As Date

        ' 5000 ms gives a deadline 5 s ahead. Polling every 100 ms can overrun by about 100 ms,
        ' and the wait follows the wall clock, so setting the clock back makes it longer.
        vParamHD1 = DateAdd(DateInterval.Second, (vDureeMillisecondes / 1000), Now)

        While Now < vParamHD1
            System.Threading.Thread.Sleep(100)
        End While

    End Sub

    ''' <summary>
    ''' Returns the 8.3 form of LongPath from kernel32; the 260-character buffer size is passed as
    ''' cchBuffer.
    ''' </summary>
    Public Function GetShortFileName(ByVal LongPath As String) As String
        Dim s As New System.Text.StringBuilder(260)
        GetShortPathName(LongPath, s, s.Capacity)
        Return s.ToString
    End Function

    Public Function JournaldeBord(ByVal vMessage As String) As Boolean

        Dim MaChaine = System.Environment.GetCommandLineArgs(0)
        Dim vresultat As String

        vresultat = MaChaine.Substring(0, MaChaine.LastIndexOf("\"c))

        JournaldeBord = False

    End Function

    Public Function Verif64Bits() As Boolean

        Dim vTestResult As Boolean
        vTestResult = True

        Dim vChemin1 As Microsoft.Win32.RegistryKey
        Dim vClePrincipale As String

        vClePrincipale = "SOFTWARE\Wow6432Node"

        ' The OS is taken as 64-bit when HKLM\SOFTWARE\Wow6432Node opens; only 64-bit Windows has
        ' that key.
        vChemin1 = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(vClePrincipale)
        
        If vChemin1 Is Nothing Then
            vTestResult = False
        Else
            vTestResult = True
            vChemin1.Close()
        End If

        Verif64Bits = vTestResult

    End Function

End Class
