''' <summary>
''' Sends command frames to a bootloader over the serial port `rs_port_new` and decodes its replies
''' into shared state such as `jest_odpowiedz`, `potwierdzenie` and version fields. Each outgoing
''' frame goes through `wyslij_naglowek`, then payload bytes, then `wyslij_sume_kontrolna`. Payload
''' bytes pass through `wyslij_bajt`, which folds them into the running CRC in `suma`; the header
''' resets `suma` to 0 before use. `odbierz_ramke` waits, copies the port's bytes into `ByteBuffer`,
''' locates a frame after five 170 bytes, checks its CRC and dispatches to
''' `wykonaj_obsluge_odebranego_zadania`.
''' </summary>
Public Class BootloaderFrameClient
    Public adres As Integer = 1
    Private dlugosc_ramki As Byte = 20
    Private typ_ramki As Byte = 0
    Public suma As Int16 = 0
    Public ByteBuffer(1002) As Byte
    Private Const kod_polecenia_odczytu_stanu As Byte = 1

    ''' <summary>
    ''' Every code is stored in `potwierdzenie`, but `jest_odpowiedz` is set only for the codes
    ''' listed here. Payload fields start four bytes after the frame start.
    ''' </summary>
    Private Sub wykonaj_obsluge_odebranego_zadania(zadanie As Integer, poczatek_ramki As Integer)

        potwierdzenie = zadanie


        If zadanie = 1 Then

            potwierdzone_przeznaczenie_pliku = 1
            jest_odpowiedz = True

        End If


        If zadanie = 2 Then

            potwierdzone_przeznaczenie_pliku = 2
            jest_odpowiedz = True

        End If

        If zadanie = 3 Then

            potwierdzone_przeznaczenie_pliku = 3
            jest_odpowiedz = True

        End If

        If zadanie = 21 Then

            odczytany_numer_wersji_biosu = ByteBuffer(poczatek_ramki + 4)

            jest_odpowiedz = True

        End If

        If zadanie = 22 Then

            jest_odpowiedz = True

        End If


        ' Copies 513 bytes (n = 0 to 512) of reply data into the SD page buffer.
        If zadanie = 230 Then

            For n As Integer = 0 To 512

                bufor_debranej_strony_SD(n) = ByteBuffer(poczatek_ramki + 4 + n)

            Next

            jest_odpowiedz = True

        End If


        If (zadanie = 249) Then

            jest_odpowiedz = True

        End If

        If (zadanie = 250) Then

            ' A 250 reply counts as answered only when its status byte equals 1.
            If ByteBuffer(poczatek_ramki + 4) = 1 Then

                jest_odpowiedz = True

            End If

        End If

        If (zadanie = 251) Then

            jest_odpowiedz = True

        End If

        If (zadanie = 252) Then

            jest_odpowiedz = True

            wersja_bootloadera = ByteBuffer(poczatek_ramki + 4)

        End If

        If (zadanie = 253) Then

            jest_odpowiedz = True

        End If


    End Sub

    Public Function odbierz_ramke() As Boolean

        Dim in_size As Integer
        Dim odebrane() As Byte
        Dim odebrana_suma As Int16
        Dim ilosc_startow As Integer = 0
        Dim skocz As Boolean



        Dim rozmiar_ramki As Integer = 0





        Dim zadanie As Integer = 0

        Dim licznik As Integer
        Dim i As Integer

        licznik = 0

        ' The 21 iterations of a 15 ms sleep give about 315 ms for the reply to arrive, while
        ' `DoEvents` keeps the UI pumping.
        For licznik = 0 To 20

            Application.DoEvents()
            Threading.Thread.Sleep(15)

        Next

        Try

            in_size = rs_port_new.BytesToRead

        Catch ex As Exception

            rs_problem = True

        End Try

        ReDim odebrane(in_size)

        Try

            rs_port_new.Read(odebrane, 0, in_size)

        Catch ex As Exception

            rs_problem = True

        End Try

        For i = 0 To Math.Min(in_size, ByteBuffer.Length - 1)

            ByteBuffer(i) = odebrane(i)

        Next



        skocz = False



        rozmiar_ramki = 0

        ilosc_startow = 0

        Dim poczatek_ramki As Integer


        Try


            ' Counts consecutive 170 bytes; any other byte resets the count, so only an unbroken
            ' run of five marks a frame.
            For licznik = 0 To Math.Min(2000, ByteBuffer.Length - 1)

                If ByteBuffer(licznik) = 170 Then

                    ilosc_startow = ilosc_startow + 1

                    If ilosc_startow = 5 Then

                        skocz = True

                        Exit For


                    End If

                Else

                    ilosc_startow = 0

                End If

            Next


            If skocz = True Then

                ' Skips any further sync bytes so the frame starts at the first non-170 byte.
                While licznik < ByteBuffer.Length AndAlso ByteBuffer(licznik) = 170

                    licznik = licznik + 1

                End While


                poczatek_ramki = licznik

                zadanie = ByteBuffer(licznik + 2)

                rozmiar_ramki = ByteBuffer(licznik + 3)

                ' A length byte of 200 stands for a 518-byte frame, since a single byte cannot
                ' hold 518.
                If rozmiar_ramki = 200 Then

                    rozmiar_ramki = 518


                End If


                Dim koniec_ramki As Integer = licznik + rozmiar_ramki

                Dim suma As Int16 = 0


                ' The CRC covers every frame byte except the last two. For example, start 10 and
                ' size 7 give `koniec_ramki` 17: bytes 10 to 14 are summed and bytes 15 and 16
                ' hold the checksum.
                For i = licznik To koniec_ramki - 1 - 2

                    suma = crc_xmodem_update(suma, ByteBuffer(i))


                Next


                odebrana_suma = BitConverter.ToInt16(ByteBuffer, koniec_ramki - 2)


                If odebrana_suma = suma Then


                    wykonaj_obsluge_odebranego_zadania(zadanie, poczatek_ramki)

                End If

            End If


        Catch

            rs_zajety = False

        End Try

        rs_zajety = False

        ' The result is always False, so callers learn the outcome only through the shared flags.
        Return False


    End Function

    Private Sub wyslij_bajt(bajt As Byte)

        ' Every byte sent here is added to the checksum, so callers use this for all bytes between
        ' the header and the CRC.
        suma = crc_xmodem_update(suma, bajt)

        Dim bufor(2) As Byte
        bufor(0) = bajt

        Try

            rs_port_new.Write(bufor, 0, 1)

        Catch ex As Exception

            rs_problem = True

        End Try

    End Sub
    Private Sub wyslij_synchro()

        Dim i As Integer
        Dim bufor(2) As Byte

        ' Clears the receive buffer so a stale reply is not parsed again after this command.
        For i = 0 To 1000

            ByteBuffer(i) = 0

        Next

        bufor(0) = 170

        ' Eight sync bytes are written directly and stay outside the CRC.
        For i = 1 To 8


            Try

                rs_port_new.Write(bufor, 0, 1)


            Catch ex As Exception

                rs_problem = True

            End Try

        Next

    End Sub
    Private Sub wyslij_int16(s As Integer)

        Dim b As Byte()

        ' `GetBytes` of an Integer yields four bytes; only the first two, the low-order pair on a
        ' little-endian host, are sent.
        b = BitConverter.GetBytes(s)

        wyslij_bajt(b(0))
        wyslij_bajt(b(1))

    End Sub

    Private Sub wyslij_int32(val As UInt32)
        Dim b As Byte()
        b = BitConverter.GetBytes(val)
        wyslij_bajt(b(0))
        wyslij_bajt(b(1))
        wyslij_bajt(b(2))
        wyslij_bajt(b(3))
    End Sub
    ''' <summary>
    ''' Writes the checksum directly so its own bytes are not folded into `suma`.
    ''' </summary>
    Private Sub wyslij_int16_CRC(s As Integer)

        Dim b As Byte()

        b = BitConverter.GetBytes(s)

        Try

            rs_port_new.Write(b, 0, 2)

        Catch ex As Exception

            rs_problem = True

        End Try

    End Sub
    ''' <summary>
    ''' Rounds to a 16-bit value and writes it outside the running checksum.
    ''' </summary>
    Private Sub wyslij_16(val As Double)
        Dim w As Int16 = Math.Round(val)
        Dim a As Byte()
        a = BitConverter.GetBytes(w)
        rs_port_new.Write(a, 0, 2)

    End Sub
    Private Sub wyslij_dlugosc_ramki()
        wyslij_bajt(dlugosc_ramki)
    End Sub
    Private Sub wyslij_adres()
        wyslij_int16(adres)
    End Sub
    Private Sub wyslij_typ_ramki()
        wyslij_bajt(typ_ramki)
    End Sub
    Private Sub wyslij_sume_kontrolna()
        wyslij_int16_CRC(suma)
    End Sub
    Private Sub wyslij_naglowek()
        suma = 0
        wyslij_synchro()
        wyslij_adres()
        wyslij_typ_ramki()
        wyslij_dlugosc_ramki()
    End Sub
    Private Sub wyslij_polecenie(nr_polecenia As Byte)
        ' The count 7 covers address (2), type (1), length (1), command (1) and CRC (2).
        dlugosc_ramki = 7
        wyslij_naglowek()
        wyslij_bajt(nr_polecenia)
        wyslij_sume_kontrolna()
    End Sub
    Public Sub wyslij_polecenie_odczytu_stanu()
        wyslij_polecenie(kod_polecenia_odczytu_stanu)
    End Sub

    Public Sub wyslij_polecenie_odczytu_wersji_biosu()

        wyslij_polecenie_do_botladera(21)

    End Sub

    Public Sub sprawdz_czy_botlader_uruchomiony()

        wyslij_polecenie_do_botladera(21)

    End Sub

    Public Sub wyslij_polecenie_normalnej_pracy()


    End Sub

    Public Sub odczytaj_wersje_bootloadera()
        wyslij_polecenie_do_botladera(252)



    End Sub

    Public Sub wyslij_polecenie_o_przeznaczeniu_pliku()


        wyslij_polecenie_do_botladera(przeznaczenie_pliku)


    End Sub


    Public Sub wyslij_polecenie_uruchomienia_bootloadera()

        wyslij_polecenie(249)


    End Sub

    Private Sub wyslij_polecenie_do_botladera(nr_polecenia As Byte)

        ' Bootloader commands send length 0 and pad the command with 258 zero bytes before the
        ' CRC.
        dlugosc_ramki = 0

        wyslij_naglowek()

        wyslij_bajt(nr_polecenia)


        For i As Integer = 1 To 258

            wyslij_bajt(0)

        Next


        wyslij_sume_kontrolna()

    End Sub


    Public Sub wyslij_strone(nr_strony As Int16)


        Dim msb As Byte
        Dim lsb As Byte

        ' Page 300 gives msb 1 and lsb 44; unlike the address, the high byte is sent first.
        msb = Math.Floor(nr_strony / 256)

        lsb = nr_strony - msb * 256

        ' `dlugosc_ramki` is not set here, so the header carries whatever the previous command
        ' left in it.
        wyslij_naglowek()
        wyslij_bajt(250)
        wyslij_bajt(msb)
        wyslij_bajt(lsb)


        For i As Integer = 0 To 255

            wyslij_bajt(wysylana_zawartosc_strony(i))

        Next


        wyslij_sume_kontrolna()

    End Sub


End Class
