Module Module1

    Dim key(255) As Byte

    Sub Main()
        Dim line_cmd As String
        Dim img As Integer

        ' Analizza la linea di comando
        line_cmd = GetCommandLineArgs()
        img = -1

        Dim StrEle() As String
        StrEle = My.Application.CommandLineArgs.ToArray()

        Dim StartIMG As Integer = 0
        Dim Azione As String = ""

        Console.WriteLine("Welcome in Krypter.net - (Copyrights 2013 Marco Rossi) " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor)

        img = StrEle.GetLength(0)

        If Trim(line_cmd) = "" Then
            img = -1
        End If

        Console.WriteLine(line_cmd)

        If Len(line_cmd) = 0 Then

            Console.WriteLine("No file has selected! ? -> list of commands.")

        Else
            GoTo Rotella
        End If
Comandi:
        Do


            Dim Manual As String = ""
            Dim img_file As String


            Console.Write("Krypter>")

            'se sono dentro la catena d'immagini a rotella
            If Azione <> "" Then
                'e usa azioni automatiche
                If UCase(Azione) = "K" Or UCase(Azione) = "AK" Then Manual = "Krypt " & StrEle(StartIMG)
                If UCase(Azione) = "D" Or UCase(Azione) = "AD" Then Manual = "DeKrypt " & StrEle(StartIMG)
                StartIMG = StartIMG + 1
                'con AK/AD l'azione resta per i file seguenti
                If Len(Azione) = 1 Or StartIMG = img Then Azione = ""
            Else
                'altrimenti usa quelle manuali
                Manual = Console.ReadLine
                If Manual Is Nothing Then End
            End If

            If Manual = "?" Then
                Console.WriteLine("Krypter - Copyrights 2013 Marco Rossi")
                Console.WriteLine("")
                Console.WriteLine("   ?                  - Help")
                Console.WriteLine("-------- Krypt Features")
                Console.WriteLine("   Krypt [filename]   - to Krypt a file")
                Console.WriteLine("   DeKrypt [filename] - to DeKrypt a file")
                Console.WriteLine("                        (Important: need to have kry.key file in same dir.)")
                Console.WriteLine("--------- Info features")
                Console.WriteLine("   dir                - list of files in app path.")
                Console.WriteLine("-- Command Line Options")
                Console.WriteLine("   Kripter.exe [File1] [File2] [File3] ...")
                Console.WriteLine("----------------------- ")
                Console.WriteLine("   quit/exit          - exit Krypter.")

                Continue Do
            End If

            If LCase(Manual) = "dir" Then
                Console.WriteLine("")
                Console.WriteLine("Path: " & CurDir())
                Dim Dir As New IO.DirectoryInfo(CurDir())
                Dim File2 As IO.FileInfo
                Dim Lu As Integer
                For Each File2 In Dir.GetFiles
                    Lu = Len(File2.Name)
                    If Lu > 40 Then Lu = 40
                    Console.WriteLine(Mid(File2.Name, 1, 40) & Space(40 - Lu) & " - " & File2.LastWriteTime.ToShortDateString & " " & File2.Length & " bytes")
                Next
                Continue Do
            End If


            If LCase(Manual) = "quit" Or LCase(Manual) = "exit" Then
                End
                Continue Do
            End If

            If LCase(Mid(Manual, 1, 5)) = "krypt" Then
                creachiave(key)
                img_file = Mid(Manual, 7)
                Krypt(img_file)
                If img > 1 And StartIMG < img Then Exit Do
                Continue Do
            End If

            If LCase(Mid(Manual, 1, 7)) = "dekrypt" Then
                creachiave(key)
                img_file = Mid(Manual, 9)
                DeKrypt(img_file)
                If img > 1 And StartIMG < img Then Exit Do
                Continue Do
            End If

            Console.WriteLine("Invalid command: " & Manual & " try ?")
        Loop

        ' Processo immagine a rotella
Rotella:
        Do
            Console.WriteLine("")
            Console.WriteLine(StartIMG + 1 & ") " & StrEle(StartIMG))
            Console.WriteLine("")

            If UCase(Azione) <> "AK" And UCase(Azione) <> "AD" Then
                Console.WriteLine("Select [K] to Krypt file or [D] to Dekript. All Krypt [AK] All DeKrypt [AD].")
                Console.Write("-->")
                Azione = Console.ReadLine()
                If Azione Is Nothing Then End
            End If

            Select Case UCase(Azione)
                Case "K", "AK"
                    Console.WriteLine("Krypting...")

                    GoTo Comandi

                Case "D", "AD"
                    Console.WriteLine("Dekrypting...")

                    GoTo Comandi

            End Select
        Loop
    End Sub

    Public Sub creachiave(ByVal chiave() As Byte)
        Dim sw As IO.StreamWriter
        Dim pos As Integer
        Dim i As Integer
        Dim r As Integer
        Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
        Dim casuale(0) As Byte

        Try

            Array.Clear(chiave, 0, chiave.Length)
            sw = New IO.StreamWriter(CurDir & "\Chiave.key")
            ' write a line of text to the file
            'creo una chiave
            For i = 0 To 255
ComeFo:
                rng.GetBytes(casuale)
                pos = casuale(0) + 1
                'ora verifico se questa posizione non è già usata
                For r = 0 To i
                    'se ho raggiunto i che è uguale alla ricerca
                    If i = 255 Then GoTo Scrivi 'ho finito
                    'se ho trovato gia questa posizione la rifaccio
                    If chiave(r) = pos - 1 Then GoTo ComeFo
                Next
                'metto chiave
                chiave(i) = pos - 1
                'scrivo file
                sw.Write(Format(chiave(i), "000"))
            Next
Scrivi:
            sw.Write(Format(chiave(i), "000"))

            sw.Close()
        Catch e As Exception
            Console.WriteLine("Error: " & e.Message)
        End Try
    End Sub

    Public Function trovabite(ByVal pos As Byte) As Byte
        Dim i As Integer
        Dim val As Byte
        For i = 0 To 255
            If key(i) = pos Then
                val = CByte(i)
                Exit For
            End If
        Next
        trovabite = val
    End Function


    Function GetCommandLineArgs() As String
        GetCommandLineArgs = Command()

    End Function
    Public Function Krypt(ByVal file As String) As Boolean
        Dim br As IO.BinaryReader = Nothing
        Dim bw As IO.BinaryWriter = Nothing
        Try

            ' apro di sola lettura filesorgente
            br = New IO.BinaryReader(IO.File.Open(file, IO.FileMode.Open))
            ' apro di scrittura in nuovo file
            bw = New IO.BinaryWriter(IO.File.Open(file & ".Kry", IO.FileMode.Create))

            FileCopy(CurDir() & "\Chiave.key", file & ".Kry" & ".Key")

            Console.WriteLine("Krypting file")
            Console.WriteLine("")
            Do
                Try
                    Dim bite As Byte
                    'leggo il bite
                    bite = br.ReadByte
                    'lo cripto e salvo
                    bw.Write(key(bite))
                Catch e As IO.IOException
                    Exit Do
                End Try
            Loop
            Console.WriteLine("Create file Kry -> " & file & ".Kry")
            Console.WriteLine("Create Key -> " & file & ".Kry.Key")
            Console.WriteLine("Remember Key file is unique Key dont trash!")
            Console.WriteLine("Done.")
            br.Close()
            bw.Close()
            Kill(CurDir() & "\Chiave.key")
        Catch e As Exception
            Console.WriteLine("Error: " & e.Message)
            If br IsNot Nothing Then br.Close()
            If bw IsNot Nothing Then bw.Close()
        End Try
    End Function

    Public Function DeKrypt(ByVal file As String) As Boolean
        Dim br As IO.BinaryReader = Nothing
        Try

            ' controllo se il file di input sia kry

            br = New IO.BinaryReader(IO.File.Open(file, IO.FileMode.Open))

            If Not LCase(Right(file, 3)) = "kry" Then
                Console.WriteLine("File not Krypted or not Kry ext.")
                br.Close()
                Return False
            End If

            ' apro di sola lettura il file della chiave
            Dim fkey As New IO.StreamReader(file & ".Key")
            Dim a As String
            Dim i As Integer, pos As Integer
            Do Until fkey.EndOfStream
                a = fkey.ReadLine
                pos = 1 'indica la posizione iniziale
                'scorro la riga
                For i = 0 To 255
                    key(i) = CByte(Val(Mid(a, i + pos, 3)))
                    pos = pos + 2
                Next
            Loop
            ' apro di scrittura in nuovo file solo dopo aver letto la chiave
            Dim bw As IO.BinaryWriter
            bw = New IO.BinaryWriter(IO.File.Open(Mid(file, 1, Len(file) - 4), IO.FileMode.Create))
            Console.WriteLine("DeKrypting file")
            Console.WriteLine("")

            Do
                Try
                    Dim bite As Byte
                    'leggo il bite
                    bite = br.ReadByte
                    'lo decripto e salvo
                    bw.Write(trovabite(bite))
                Catch e As IO.IOException
                    Exit Do
                End Try
            Loop
            Console.WriteLine("Create file -> " & Mid(file, 1, Len(file) - 4))
            Console.WriteLine("Done.")
            br.Close()
            bw.Close()
            fkey.Close()
        Catch e As Exception
            Console.WriteLine("Error: " & e.Message)
            If br IsNot Nothing Then br.Close()
        End Try
    End Function

End Module
