' Converts one point from Cassini-Soldner cadastral coordinates into Gauss-Boaga or regional
' coordinates, with one public Conversione_ function per method. The caller must first set the
' shared fields Xp, Yp and InfoOrigini, because no method takes the point as an argument. Each
' Gauss-Boaga method returns a two-element array with easting at index 0 and northing at index 1.
' Conversione_helmert chains five private steps: Cassini to geographic on the starting ellipsoid,
' geocentric Cartesian, a seven-parameter shift, geographic on Hayford, then the Gauss-Boaga
' projection. Methods with a Try block log failures to logger and to filelogcomune, then return
' Nothing.
Imports log4net
Imports System.Math
Imports System.Runtime.InteropServices
Imports it.dalbeno.norratra.Cxf2ShapeConverter.objects


Namespace utilities
Public Class MetodiTrasformaz

    ''' <summary>
    ''' Every Catch block writes to this file number with PrintLine, so it must refer to a file
    ''' already opened for output before any conversion can fail.
    ''' </summary>
    Public filelogcomune As Integer
    ''' <summary>
    ''' Xp is read as the offset along the meridian, feeding the northing, and Yp as the transverse
    ''' offset, feeding the easting.
    ''' </summary>
    Public Xp As Double
    Public Yp As Double
    ''' <summary>
    ''' Each method reads a different subset of these parameters, so the fields used by the chosen
    ''' method must be filled before the call.
    ''' </summary>
    Public InfoOrigini As objects.DatiOrigini

    ''' <summary>
    ''' CONVERSIONI DI COORDINATE DA CARTOGRAFICHE (CASSINI SOLDNER) IN GAUSS BOAGA CUBE BECKER
    ''' Algoritmo di conversione utilizzato dall'ANAS Campania, progetto dell'Istituto di Cartografia della facolta di Architettura di Firenze"
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Conversione_sferoidiciCB() As Double()

        Dim Conv(1) As Double
        Dim w, a, b, DeltaLambda, cfc, P1, P2, cost, sent, fac As Double
        Dim Nc, Ec, Gcor As Double


        ' Removes the 0.9996 scale and the 2520000 false easting from the origin, and the last two
        ' assignments put them back. For Xp = Yp = 0, cost and sent are 0 and b = Ec, so the
        ' result is exactly (E, N) of the origin.
        Nc = InfoOrigini.N / 0.9996
        Ec = (InfoOrigini.E - 2520000) / 0.9996
        ' The rotation cfc between the Cassini and Gauss-Boaga axes is a series in the origins'
        ' longitude difference at latitude fiB, plus the offset da, in radians.
        DeltaLambda = InfoOrigini.loB - InfoOrigini.l2B
        a = DeltaLambda * Sin(InfoOrigini.fiB) * (1 + (DeltaLambda ^ 2) * Cos(InfoOrigini.fiB) ^ 2 * 1 / 3 * (1 + 0.020157656 * Cos(InfoOrigini.fiB) ^ 2))
        cfc = a + InfoOrigini.da ' è in radianti
        ' P1 and P2 add spherical terms in RoB to the planar offsets. With Xp = 1000 and Yp = 0,
        ' P1 = 1000 and P2 = 0, because every correction carries Yp² or a Yp factor.
        P1 = Xp * (1 - (Yp ^ 2) / (3 * (InfoOrigini.RoB ^ 2)))
        P2 = Yp * (1 + (Xp ^ 2) / (6 * (InfoOrigini.RoB ^ 2)))
        ' Rotating (P1, P2) by cfc gives cost, which becomes the northing offset, and sent, which
        ' becomes the easting offset.
        cost = P1 * Cos(cfc) + P2 * Sin(cfc)
        sent = P2 * Cos(cfc) - P1 * Sin(cfc)
        Gcor = Ec + sent
        w = ((Ec ^ 2) + Ec * Gcor + (Gcor ^ 2)) / 3
        b = Ec + sent * (1 + (w / (2 * (InfoOrigini.RoH ^ 2)))) - (cost ^ 2) / (6 * (InfoOrigini.RoH ^ 2)) * (3 * Ec + sent)
        fac = Nc + cost * (1 + ((3 * (b ^ 2) - (sent ^ 2)) / (6 * (InfoOrigini.RoH ^ 2))))
        Conv(1) = fac * 0.9996
        Conv(0) = b * 0.9996 + 2520000
        Return Conv
    End Function

    ''' <summary>
    ''' CONVERSIONE DI COORDINATE IN DEL. EMILIANO  VERSIONE "SOSSAI"
    ''' Algoritmo proveniente dalla documentazione della REGIONE  EMILIA ROMAGNA
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Conversione_emiliano() As Double()
        Dim listaResult(1) As Double

        Try
            ' This is a four-parameter similarity: Se scales, R1e and R2e rotate, and T1e and T2e
            ' translate. With R1e = 1, R2e = 0 and Se = 1, the result is (Yp + T1e, Xp + T2e).
            listaResult(0) = (Yp * InfoOrigini.R1e + Xp * InfoOrigini.R2e) * InfoOrigini.Se + InfoOrigini.T1e
            listaResult(1) = (Yp * -InfoOrigini.R2e + Xp * InfoOrigini.R1e) * InfoOrigini.Se + InfoOrigini.T2e
            Return listaResult
        Catch ex As Exception
            logger.Error("Errore nel calcolo col metodo Sossai (funzione Conversione_emiliano): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: nel calcolo col metodo Sossai: " & ex.Message)
            Return Nothing
        Finally
            ' Return has already taken the array reference, so clearing the local here does not
            ' change what the caller receives.
            listaResult = Nothing
        End Try
    End Function


    ''' <summary>
    ''' CONVERSIONI DI COORDINATE CASSINI SOLDNER IN GAUSS BOAGA CUBE BECKER CON SOLUZIONE DI PIU PROBABILE UTILIZZATA 
    ''' DALL' ARPA DI FIRENZE (vers1,vers2), ANAS E RE DEL VENETO, REGIONE MARCHE (intorno serie)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Conversione_probabilisticoCB() As Double()
        Dim TEMP, Vmla, Vmle, Vmla2, tau, delta, Yc, Xc, Xcor, Ycor, Gcor, Nc, Ec, Ecor As Double
        Dim Conv(1) As Double

        ' Same de-scaling of the origin as in Conversione_sferoidiciCB; the final two assignments
        ' restore the scale and false easting.
        Nc = InfoOrigini.N / 0.9996
        Ec = (InfoOrigini.E - 2520000) / 0.9996
        Yc = Xp
        Xc = Yp * (1 + (Yp ^ 2) / (6 * (InfoOrigini.RoB ^ 2)))

        ' TEMP and tau are second-order terms scaled by InfoOrigini.t. With t = 0 they become 1
        ' and 0, so Vmle = Yc and Vmla = Xc.
        TEMP = 1 - InfoOrigini.t * Yc * Xc / (3 * InfoOrigini.RoB ^ 2)
        tau = InfoOrigini.t / (6 * (InfoOrigini.RoB ^ 2)) * ((Yc ^ 2) - (Xc ^ 2))
        Vmle = TEMP * (Yc - tau * Xc)
        Vmla = TEMP * (Xc + tau * Yc)
        ' The rotation-scale pair (r, S) and the translations T1, T2 are applied here. Vmla2
        ' becomes the northing offset and Gcor the easting offset, which then get the same RoH
        ' series as Conversione_sferoidiciCB.
        Vmla2 = Vmle * InfoOrigini.r + Vmla * InfoOrigini.S + InfoOrigini.T1
        Gcor = Vmla * InfoOrigini.r - Vmle * InfoOrigini.S + InfoOrigini.T2
        Xcor = Vmla2 * (1 - (Gcor ^ 2) / (3 * InfoOrigini.RoH ^ 2))
        Ycor = Gcor * (1 + ((Vmla2 ^ 2 - Gcor ^ 2) / (6 * (InfoOrigini.RoH ^ 2))))
        delta = Ec + Ycor
        TEMP = ((Ec ^ 2) + Ec * delta + (delta ^ 2)) / 3
        Ecor = Ec + Ycor * (1 + (TEMP / (2 * (InfoOrigini.RoH ^ 2)))) - (Xcor ^ 2) / (6 * (InfoOrigini.RoH ^ 2)) * (3 * Ec + Ycor)
        Conv(1) = (Nc + Xcor * (1 + (3 * Ecor ^ 2 - Ycor ^ 2) / (6 * (InfoOrigini.RoH ^ 2)))) * 0.9996
        Conv(0) = Ecor * 0.9996 + 2520000
        Return Conv
    End Function

    ''' <summary>
    ''' Calls the steps in fixed order, each consuming the previous array. A failing step returns
    ''' Nothing, so the next one fails on indexing inside its own Try and logs too. One failure
    ''' therefore gives a log line per remaining step and Nothing here.
    ''' </summary>
    Public Function Conversione_helmert() As Double()

        'dichiaro la via di uscita divento una function con interno le soluzioni 
        Dim finalX0 As Double()
        Dim avviocorretto As Double()
        Dim passone As Double()
        Dim passtwo As Double()
        Dim passthird As Double()
        Dim passforth As Double()

        Try
            'AMBITO DI TORINO 
            'comincio trasformare da cassini a coordinate geografiche

            avviocorretto = CalcoloCoordGeografiche(Xp, Yp)

            'ora passo al calcolo 
            passone = CalcoloCoordCartesiane(avviocorretto)

            passtwo = calcoloCartesianeHayford(passone)

            passthird = calcoloGeograficheHayford(passtwo)

            passforth = calcoloGaussBoaga(passthird)

            finalX0 = passforth
            'AMBITO DI TORINO 

            Return finalX0

        Catch ex As Exception
            logger.Error("Errore nel calcolo col metodo Helmert (funzione Conversione_helmert): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: nel calcolo col metodo di Helmert: " & ex.Message)
            Return Nothing
        Finally
            avviocorretto = Nothing
            passone = Nothing
            passtwo = Nothing
            passthird = Nothing
            passforth = Nothing
        End Try

    End Function

    ''' <summary>
    ''' CALCOLA LE COORDINATE GEOGRAFICHE SUL ELLISSOIDE DI PARTENZA .
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CalcoloCoordGeografiche(ByVal Xp As Double, ByVal Yp As Double) As Double()

        '//////////////////////////////////////////////////////////////////////////////////////////////////
        'ritorna un array con coord geografiche ..

        Dim arrayCoordinateR As Double() = New Double(1) {}

        ' In this function Xp and Yp are the parameters, which shadow the class fields of the same
        ' names.
        Dim lamb01, lamb02, latCalc, lonCalc, latFin, lonFin, rtmp As Double

        Dim R, E, N, X0, L2, Nsf, Leu As Double

        Dim var_primofiB, var_primoN As Double

        Dim var_ultimoleu, var_ultimoG, var_ultimoB As Double
        Dim Tan2 As Double


        Try


            ' R is the semi-major axis and E the squared eccentricity of the starting ellipsoid. N
            ' and X0 are zero origins, so Yp and Xp enter unchanged.
            R = 6377397.155
            E = 0.00667437223
            N = 0
            X0 = 0

            '//////////////////////////////////////////////////////////////////////////////////////////////////
            'passaggio da coo CS in B,L
            var_primofiB = R * ((1 - E / 4 - (3 * E ^ 2) / 64 - (5 * E ^ 3) / 256) * InfoOrigini.fiB - ((3 * E) / 8 + (3 * E ^ 2) / 32 + (45 * E ^ 3) / 1024) * Sin(2 * InfoOrigini.fiB) + ((15 * E ^ 2) / 256 + (45 * E ^ 3) / 1024) * Sin(4 * InfoOrigini.fiB) - ((35 * E ^ 3) / 3072) * Sin(6 * InfoOrigini.fiB))

            ' var_primofiB is the meridian arc from the equator to fiB. L2 is the third flattening
            ' derived from E, used by the footpoint series below.
            L2 = (1 - (1 - E) ^ 0.5) / (1 + (1 - E) ^ 0.5)

            ' Adding Xp to the origin's arc gives the footpoint's arc. Division by the rectifying
            ' radius and the L2 series then turn it into the footpoint latitude var_ultimoB.
            var_primoN = var_primofiB + (Xp - X0)

            var_ultimoG = var_primoN / (R * (1 - E / 4 - (3 * E ^ 2) / 64 - (5 * E ^ 3) / 256))

            var_ultimoB = var_ultimoG + (((3 * L2) / 2) - ((27 * L2 ^ 3) / 32)) * Sin(2 * var_ultimoG) + (((21 * L2 ^ 2) / 16) - ((55 * L2 ^ 4) / 32)) * Sin(4 * var_ultimoG) + ((151 * L2 ^ 3) / 96) * Sin(6 * var_ultimoG) + ((1097 * L2 ^ 4) / 512) * Sin(8 * var_ultimoG)

            Nsf = R / ((1 - E * (Sin(var_ultimoB)) ^ 2) ^ 0.5)

            Leu = R * (1 - E) / (1 - E * (Sin(var_ultimoB)) ^ 2) ^ 1.5

            Tan2 = (Tan(var_ultimoB)) ^ 2

            ' var_ultimoleu is the transverse offset as an angle on the prime vertical. With Yp =
            ' 0 both following series vanish, giving latitude var_ultimoB and longitude loB.
            var_ultimoleu = (Yp - N) / Nsf

            rtmp = var_ultimoB - (((Nsf * Tan(var_ultimoB)) / Leu) * (((var_ultimoleu ^ 2) / 2) - (((1 + 3 * Tan2) * (var_ultimoleu ^ 4)) / 24)))

            lamb02 = InfoOrigini.loB + (var_ultimoleu - (Tan2 * (var_ultimoleu ^ 3) / 3) + ((1 + 3 * Tan2) * Tan2 * (var_ultimoleu ^ 5)) / 15) / Cos(var_ultimoB)

            '//////////////////////////////////////////////////////////////////////
            latCalc = rtmp
            lonCalc = lamb02
            ' Adds a fixed longitude offset written in packed degrees.minutesseconds form;
            ' latitude is left unchanged.
            lamb01 = trasforma_gradi_radianti(8.5515709)
            latFin = latCalc
            lonFin = lonCalc + lamb01
            '//////////////////////////////////////////////////////////////////////

            'ritorno le coord geografiche
            arrayCoordinateR(0) = latFin
            ' Latitude goes at index 0 and longitude at index 1, the order CalcoloCoordCartesiane
            ' reads.
            arrayCoordinateR(1) = lonFin

            Return arrayCoordinateR

        Catch ex As Exception
            logger.Error("Errore nel calcolo coordinate Geografiche da punti GB con Helmert (funzione CalcoloCoordGeografiche): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: nel calcolo coordinate Geografiche da punti GB con Helmert" & ex.Message)
            Return Nothing
        Finally
            latFin = Nothing
            lonFin = Nothing
            arrayCoordinateR = Nothing
            R = Nothing
            E = Nothing
            N = Nothing
            X0 = Nothing
            var_primofiB = Nothing
            L2 = Nothing
            var_primoN = Nothing
            var_ultimoG = Nothing
            var_ultimoB = Nothing
            Nsf = Nothing
            Leu = Nothing
            Tan2 = Nothing
            var_ultimoleu = Nothing
            lamb01 = Nothing
            latCalc = Nothing
            lonCalc = Nothing
            rtmp = Nothing
            lamb02 = Nothing
        End Try

    End Function

    ''' <summary>
    ''' CALCOLARE LE COORDINATE CARTESIANE SUL ELLISSOIDE DI PARTENZA .
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CalcoloCoordCartesiane(ByVal geog As Double()) As Double()
        'formulario distruttorio che ritorna le coordinate Cartesiane su Ellipsoide di partenza
        Dim fiB, loB, Nsf, Xcart, R, Et, Ycart, Zcart As Double
        Dim arraycoord(2) As Double
        Try
            fiB = geog(0)
            loB = geog(1)
            R = 6377397.155
            Et = 0.00667437223
            ' Uses the same R and Et as the previous step and assumes zero ellipsoidal height. For
            ' instance, (fiB, loB) = (0, 0) yields (R, 0, 0).
            Nsf = R / ((1 - Et * (Sin(fiB)) ^ 2)) ^ (1 / 2)
            Xcart = Nsf * Cos(fiB) * Cos(loB)
            Ycart = Nsf * Cos(fiB) * Sin(loB)
            Zcart = Nsf * (1 - Et) * (Sin(fiB))
            arraycoord(0) = Xcart
            arraycoord(1) = Ycart
            arraycoord(2) = Zcart
            'ritorna un array con coord cartesiane su ellisoide partenza
            Return arraycoord
        Catch ex As Exception
            logger.Error("Errore nel calcolo coordinate Cartesiane da punti CS con Helmert (funzione CalcoloCoordCartesiane): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: nel calcolo coordinate Cartesiane da punti CS con Helmert " & ex.Message)
            Return Nothing
        Finally
            fiB = Nothing
            loB = Nothing
            R = Nothing
            Et = Nothing
            Nsf = Nothing
            Xcart = Nothing
            Ycart = Nothing
            Zcart = Nothing
            arraycoord = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Applies a linearised seven-parameter Helmert shift: translations T1-T3, small rotations
    ''' R1-R3 and scale difference S. With every parameter zero the output equals the input; S =
    ''' 0.00001 alone enlarges each coordinate by 10 ppm.
    ''' </summary>
    Private Function calcoloCartesianeHayford(ByVal carto As Double()) As Double()

        Dim NO, EO, delta0 As Double
        Dim finalHayfor As Double()
        Dim arraydelta As Double() = New Double(2) {}
        'distruttivo punto carto
        Dim neb, eeb, dzb As Double
        Try
            NO = carto(0)
            EO = carto(1)
            delta0 = carto(2)

            neb = (NO + InfoOrigini.T1 + (EO * InfoOrigini.R3) - (delta0 * InfoOrigini.R2)) + (NO * InfoOrigini.S)
            eeb = (InfoOrigini.T2 - (NO * InfoOrigini.R3)) + (EO + (delta0 * InfoOrigini.R1)) + (EO * InfoOrigini.S)
            dzb = (InfoOrigini.T3 + (NO * InfoOrigini.R2) - (EO * InfoOrigini.R1)) + (delta0 + (delta0 * InfoOrigini.S))

            arraydelta(0) = neb
            arraydelta(1) = eeb
            arraydelta(2) = dzb

            'ritorno il pezzo di metodologia
            finalHayfor = arraydelta
            Return finalHayfor
        Catch ex As Exception
            logger.Error("Errore nel calcolo coordinate Cartesiane su Hayford con Helmert (funzione calcoloCartesianeHayford): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: nel calcolo coordinate Cartesiane su Hayford con Helmert " & ex.Message)
            Return Nothing
        Finally
            NO = Nothing
            EO = Nothing
            delta0 = Nothing
            neb = Nothing
            eeb = Nothing
            dzb = Nothing
            arraydelta = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Latitude starts at Atan(Z/t), where t is the distance from the polar axis. It is iterated
    ''' until two successive values differ by less than 1e-12 rad.
    ''' </summary>
    Private Function calcoloGeograficheHayford(ByVal carto As Double()) As Double()
        'formulario che riceve in ingresso il precedente e il procedimento continua
        Dim finalCoordGeoe As Double()

        Dim neb, eeb, dzb As Double

        Dim arraycoord As Double() = New Double(1) {}
        Dim a, f, Z, _
            Aw, _
            N, E0, _
            t, b, _
            r0, f0, fic, l, _
            Grad_f, _
            ri, _
            g, dif, Rket, _
            arrclong, arcplat As Double

        Try
            neb = carto(0)
            eeb = carto(1)
            dzb = carto(2)

            ' f is used as the squared eccentricity, as in 1 - f·sin² and b = a·√(1 - f).
            a = 6378388.0E+00
            f = 0.00672267
            E0 = 2520000.0E+00
            dif = 0.0E+00
            Rket = 0.9996

            ' Keeps longitude within ±90°. If neb = 0, Double division gives infinity and Atan
            ' returns π/2 instead of throwing.
            Aw = Atan(eeb / neb)
            t = Sqrt(neb ^ 2 + eeb ^ 2)
            f0 = Atan(dzb / t)
            b = a * Sqrt(1 - f)
            Grad_f = f / (1 - f)
            Do
                r0 = f0
                N = a / Sqrt(1 - f * (Sin(f0)) ^ 2)
                ri = t / Cos(f0) - N
                g = Atan(dzb * a / (t * b))
                f0 = Atan((dzb + Grad_f * b * (Sin(g)) ^ 3) / (t - f * a * (Cos(g)) ^ 3))
            Loop Until Abs(f0 - r0) < 10 ^ (-12)
            fic = f0

            ' Subtracts a fixed packed-DMS offset. The output order is reversed relative to
            ' CalcoloCoordGeografiche: longitude at index 0, latitude at index 1, as
            ' calcoloGaussBoaga reads them.
            arrclong = trasforma_gradi_radianti(12.27084) 'questo è l'angolo theta
            l = Aw - arrclong
            arcplat = fic


            'istanzio l'array
            arraycoord(0) = l
            arraycoord(1) = arcplat

            finalCoordGeoe = arraycoord

            Return finalCoordGeoe
        Catch ex As Exception
            logger.Error("Errore nel calcolo coordinate Geografiche su Hayford con Helmert (funzione calcoloGeograficheHayford): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: nel calcolo coordinate Geografiche su Hayford con Helmert  " & ex.Message)
            Return Nothing
        Finally
            neb = Nothing
            eeb = Nothing
            dzb = Nothing
            Z = Nothing
            N = Nothing
            ri = Nothing
            f0 = Nothing
            r0 = Nothing
            arrclong = Nothing
            Grad_f = Nothing
            Aw = Nothing
            fic = Nothing
            a = Nothing
            f = Nothing
            E0 = Nothing
            dif = Nothing
            Rket = Nothing
            t = Nothing
            b = Nothing
            g = Nothing
            l = Nothing
            arcplat = Nothing
            arraycoord = Nothing
        End Try

    End Function

    Private Function calcoloGaussBoaga(ByVal geog As Double()) As Double()
        'Questo pezzo ritorna le coordinate Gauss-Boaga
        Dim arraycartoGB As Double()
        Dim Fis, arrclong, E, Ra, Rp, _
            E0, N0, Wo, _
            Xa, Ya, Nu, A, Gradif, Eta2, Tan2, EbH, NbH As Double
        Dim arraycoord As Double() = New Double(1) {}
        Dim lon, lati As Double
        Try

            lon = geog(0)
            lati = geog(1)

            ' Fis = 0 makes Xa exactly zero, so the northing is measured from the equator.
            Fis = 0
            Wo = 2.32516
            arrclong = trasforma_gradi_radianti(Wo)
            Ra = 6378388.0E+00
            E = 0.00672267

            E0 = 2520000.0E+00
            N0 = 0.0E+00
            Rp = 0.9996
            Xa = Ra * ((1 - E / 4 - (3 * E ^ 2) / 64 - (5 * E ^ 3) / 256) * Fis - ((3 * E) / 8 + (3 * E ^ 2) / 32 + (45 * E ^ 3) / 1024) * Sin(2 * Fis) + ((15 * E ^ 2) / 256 + (45 * E ^ 3) / 1024) * Sin(4 * Fis) - ((35 * E ^ 3) / 3072) * Sin(6 * Fis))
            Gradif = E / (1 - E)
            Ya = Ra * ((1 - E / 4 - (3 * E ^ 2) / 64 - (5 * E ^ 3) / 256) * lati - ((3 * E) / 8 + (3 * E ^ 2) / 32 + (45 * E ^ 3) / 1024) * Sin(2 * lati) + ((15 * E ^ 2) / 256 + (45 * E ^ 3) / 1024) * Sin(4 * lati) - ((35 * E ^ 3) / 3072) * Sin(6 * lati))
            Nu = Ra / (1 - E * (Sin(lati)) ^ 2) ^ (1 / 2)
            ' A is the longitude difference from the central meridian, derived from Wo in packed
            ' DMS, times cos(lati). Both transverse Mercator series are expanded in A up to A⁶.
            A = (lon - arrclong) * Cos(lati)
            Eta2 = E * (Cos(lati)) ^ 2 / (1 - E)
            Tan2 = (Tan(lati)) ^ 2
            ' E0 (2520000) is added to the easting and N0 to the northing. Example: on the central
            ' meridian A = 0, so EbH = 2520000 and NbH = 0.9996·Ya.
            EbH = E0 + Rp * Nu * (A + ((1 - Tan2 + Eta2) * (A ^ 3) / 6) + ((5 - 18 * Tan2 + Tan2 ^ 2 + 72 * Eta2 - 58 * Gradif) * (A ^ 5) / 120))
            NbH = N0 + Rp * (Ya - Xa + Nu * Tan(lati) * ((((A ^ 2) / 2) + ((5 - Tan2 + 9 * Eta2 + 4 * Eta2 ^ 2) * (A ^ 4) / 24) + ((61 - 58 * Tan2 + Tan2 ^ 2 + 600 * Eta2 - 330 * Gradif) * (A ^ 6) / 720))))

            arraycoord(0) = EbH
            arraycoord(1) = NbH
            arraycartoGB = arraycoord

            'ritorno le coordinate gauss boaga
            Return arraycartoGB
        Catch ex As Exception
            logger.Error("Errore nel calcolo coordinate Gauss-Boaga con Helmert (funzione calcoloGaussBoaga): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: nel calcolo coordinate Gauss-Boaga con Helmert " & ex.Message)
            Return Nothing
        Finally
            lon = Nothing
            lati = Nothing
            Fis = Nothing
            Wo = Nothing
            arrclong = Nothing
            A = Nothing
            Eta2 = Nothing
            Gradif = Nothing
            Xa = Nothing
            Ya = Nothing
            Nu = Nothing
            Tan2 = Nothing
            Ra = Nothing
            E = Nothing
            E0 = Nothing
            N0 = Nothing
            Rp = Nothing
            EbH = Nothing
            NbH = Nothing
            arraycoord = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The argument is packed sexagesimal D.MMSS, not decimal degrees. For example, 12.30 gives
    ''' intero = 12, primi = 30, secondi ≈ 0, hence 12.5° and about 0.21817 rad. Fix truncates
    ''' toward zero, so -12.30 gives -12.5°.
    ''' </summary>
    Private Function trasforma_gradi_radianti(ByVal gradi As Double) As Double
        Dim intero, primi As Integer
        Dim decimali, minuti, secondi, radianti As Double

        Try
            intero = CInt(Fix(gradi))
            minuti = (gradi - intero) * 100
            primi = CInt(Fix(minuti))
            secondi = (minuti - primi) * 100
            ' Fractional seconds survive: 12.3015 gives primi = 30 and secondi = 15, hence about
            ' 12.504167°.
            decimali = intero + (primi / 60) + (secondi / 3600)
            radianti = decimali * PI / 180

            Return radianti
        Catch ex As Exception
            logger.Error("Errore nel calcolo radianti (funzione trasforma_gradi_radianti): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: nel calcolo dei radianti " & ex.Message)
            ' Nothing becomes 0.0 for a Double return, so on error callers get a zero angle rather
            ' than a failure marker.
            Return Nothing
        Finally
            intero = Nothing
            primi = Nothing
            secondi = Nothing
            minuti = Nothing
            decimali = Nothing
            radianti = Nothing
        End Try

    End Function

    ''' <summary>
    ''' CONVERSIONE METODO EMILIANO AFFINE ARPA EMILIA ROMAGNA
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Conversione_emiliano_Affine() As Double()

        ' Affine variant of Conversione_emiliano, with separate scales SeX and SeY plus a shear
        ' term Sband. With Sband = 0 and SeX = SeY = Se, all four coefficients reduce to those of
        ' Conversione_emiliano.
        Dim listaResult(1) As Double
        Dim ValX, ValY, RStx, RSty, RSbx, RSby As Double

        Try

            ' TRASFORMAZIONI AFFINI
            RStx = InfoOrigini.SeX * (InfoOrigini.R1e - InfoOrigini.R2e * InfoOrigini.Sband)
            RSty = InfoOrigini.SeX * (InfoOrigini.R2e + InfoOrigini.R1e * InfoOrigini.Sband)
            RSbx = InfoOrigini.SeY * -InfoOrigini.R2e
            RSby = InfoOrigini.SeY * (InfoOrigini.R1e)

            ' Yp multiplies the first coefficient of each row, as in Conversione_emiliano; ValX
            ' goes to index 0 and ValY to index 1.
            ValX = InfoOrigini.T1e + (RStx * Yp) + (RSty * Xp)
            ValY = InfoOrigini.T2e + (RSbx * Yp) + (RSby * Xp)
            listaResult(1) = ValY
            listaResult(0) = ValX
            Return listaResult
        Catch ex As Exception
            logger.Error("Errore nel calcolo  col metodo affine (funzione Conversione_emiliano_Affine): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: nel calcolo col metodo affine: " & ex.Message)
            Return Nothing
        Finally
            listaResult = Nothing
            ValX = Nothing
            ValY = Nothing
            RStx = Nothing
            RSty = Nothing
            RSbx = Nothing
            RSby = Nothing
        End Try

    End Function


End Class
End Namespace
