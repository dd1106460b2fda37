' Renders a one-page PDF report of an AC unit check with PdfSharp and saves it to disk. Callers
' fill header, unitData, vehicleData and measuresData, then call GenerateReport. GenerateReport
' draws top to bottom with one running y coordinate: the title and optional logo, garage details
' read from modApp.ggarageData, date, time and operator, unit versions, vehicle and customer data,
' and the measures table. Labels come from lng_Gets, so their text follows the active language.
' The method returns True after saving, or False with the exception text left in errMessage.
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout
Imports PdfSharp.Pdf


Public Class PelveBexReport

#Region "declarations"

    ''' <summary>
    ''' Holds the exception message from the last failed GenerateReport. A later successful run does
    ''' not clear it, so check the return value first.
    ''' </summary>
    Public errMessage As String
    Public unitData As List(Of PelveBexReport.AcUnit)
    Public vehicleData As PelveBexReport.Vehicle
    Public measuresData As List(Of PelveBexReport.Measure)
    ''' <summary>
    ''' Must be set before GenerateReport, which reads it before entering its Try block. Each of its
    ''' fields may be Nothing and then falls back to a default.
    ''' </summary>
    Public header As PelveBexReport.ReportHeader

#Region "report header classes"


    Public Class Garage
        ' garage info
        Public company As String
        Public addition As String
        Public address As String
        Public postalCode As String
        Public city As String
        Public state As String
        Public phone As String
        Public phoneMobile As String
        Public fax As String
        Public email As String
        Public internetAdress As String
        Public taxNumber As String
        Public TaskId As String

    End Class

    ''' <summary>
    ''' One row of the unit block. The description is drawn in the left column at x 155, and the
    ''' value under the Version heading at x 345.
    ''' </summary>
    Public Class AcUnit
        Public Sub New(ByVal desc As String, ByVal val As String)
            description = desc : value = val
        End Sub
        Public description As String
        Public value As String
    End Class

    Public Class Vehicle
        Public id As String
        Public make As String
        Public model As String
        Public vin As String
        Public plate As String
        Public km As Integer
        ' customer data
        Public name As String
        Public surname As String
        Public phone As String
        Public town As String
        Public zipcode As String
        Public email As String
        Public operator_ As String
    End Class

    ''' <summary>
    ''' One row of the measures table. Each field that is not Nothing is drawn in its own column, at
    ''' x 55, 185, 335 and 395, lining up with the four heading labels.
    ''' </summary>
    Public Class Measure
        ' single measure value
        Public description As String
        Public unit As String
        Public measure As String
        Public result As String
    End Class

    ''' <summary>
    ''' A Nothing title gives "AC Report", a Nothing file name gives "testreport.pdf", and a Nothing
    ''' logo path means no image is drawn.
    ''' </summary>
    Public Class ReportHeader
        Public reportTitle As String
        Public reportFilename As String
        Public logoFilename As String
    End Class

#End Region

#End Region

    ''' <summary>
    ''' Builds and saves the document in one pass. Any exception inside the Try is caught, stored in
    ''' errMessage and turned into a False result. The document is disposed on both paths.
    ''' </summary>
    Public Function GenerateReport() As Boolean
        Dim repTitle As String = "AC Report"
        If Me.header.reportTitle IsNot Nothing Then
            repTitle = Me.header.reportTitle
        End If
        Dim document As PdfDocument = Nothing
        Try ' Create a new PDF document
            document = New PdfDocument

            ' Set document properties
            With document.Info
                .Author = "Ixdalin"
                .Creator = "Ixdalin"
                .Subject = "AC report for PelveBex" : .Title = repTitle
            End With

            Dim font2 As New XFont("Helvetica", 10, XFontStyleEx.Regular)
            Dim headerFont As New XFont("Helvetica", 24, XFontStyleEx.Regular)
            Dim dataFont As New XFont("Helvetica", 10, XFontStyleEx.Bold)
            Dim dataFont8 As New XFont("Helvetica", 8, XFontStyleEx.Regular)

            ' Create an empty page
            Dim page As PdfPage = document.AddPage()
            ' Get an XGraphics object for drawing
            Dim gfx As XGraphics = XGraphics.FromPdfPage(page)
            ' set margins
            Dim rightMargin As Double = page.Width.Value - 15.0
            ' Centres the title across the full page width, in a 16-point-high strip starting at y
            ' 25.
            gfx.DrawString(repTitle, headerFont, XBrushes.Black, New XRect(0, 25, page.Width, 16), XStringFormats.Center)
            ' A thin 0.4-point black pen used for every horizontal divider in the report.
            Dim boxRect As New XPen(XColors.Black, 0.4)
            ' garage data Rect
            Dim garageRect As New XRect(5.0 + 10.0, 70.0 + 15.0, rightMargin - 15.0, 16.0)
            ' !! logo
            If Me.header.logoFilename IsNot Nothing Then
                Dim fext As String = System.IO.Path.GetExtension(Me.header.logoFilename).ToLower
                Try
                    Using imag As XImage = XImage.FromFile(Me.header.logoFilename)
                    If imag IsNot Nothing Then
                        ' Draws the image at its own size, 90 points right of the strip's left
                        ' edge and level with its top. If loading fails, the exception text is
                        ' printed in red near that spot and the report carries on.
                        gfx.DrawImage(imag, garageRect.Left + 90.0, garageRect.Top)
                    End If
                    End Using
                Catch ex As Exception
                    gfx.DrawString(ex.Message, font2, XBrushes.Red, 5.0 + 10.0, 70.0 + 27.0)
                End Try
            End If
            ' --  test report title center
            gfx.DrawString(repTitle, dataFont, XBrushes.Black, garageRect, XStringFormats.TopCenter)
            ' yStart is an Integer, so each Double step is rounded when it is stored. The strip
            ' spans y 85 to 101, which puts the first divider at 116.
            Dim yStart As Integer = garageRect.Bottom + 15.0
            gfx.DrawLine(boxRect, 15.0, yStart, rightMargin, yStart)
            yStart += 15.0
            ' -- garage
            Dim strVal As String = ""
            If modApp.ggarageData.company IsNot Nothing Then
                strVal &= modApp.ggarageData.company
            End If
            ' If company is Nothing but address is set, the line starts with the " - " separator.
            ' If both are Nothing, an empty string is drawn, but the row still takes up its 16
            ' points.
            If modApp.ggarageData.address IsNot Nothing Then strVal &= " - " & modApp.ggarageData.address
            gfx.DrawString(strVal, font2, XBrushes.Black, 200.0 + 65.0, yStart)
            yStart += 16
            ' address
            strVal = ""
            If modApp.ggarageData.postalCode IsNot Nothing Then
                strVal &= modApp.ggarageData.postalCode
            End If
            If modApp.ggarageData.city IsNot Nothing Then strVal &= " - " & modApp.ggarageData.city
            If modApp.ggarageData.state IsNot Nothing Then strVal &= " - " & modApp.ggarageData.state
            gfx.DrawString(strVal, font2, XBrushes.Black, 265, yStart)
            yStart += 16
            ' phone
            strVal = ""
            If modApp.ggarageData.phone IsNot Nothing Then
                strVal &= "Tel: " & modApp.ggarageData.phone
            End If
            If modApp.ggarageData.phoneMobile IsNot Nothing Then
                strVal &= " - Mobile: " & modApp.ggarageData.phoneMobile
            End If
            If modApp.ggarageData.fax IsNot Nothing Then strVal &= " - Fax: " & modApp.ggarageData.fax
            gfx.DrawString(strVal, font2, XBrushes.Black, 265, yStart)
            yStart += 16
            ' EMail
            If modApp.ggarageData.email IsNot Nothing Then
                gfx.DrawString(modApp.ggarageData.email, font2, XBrushes.Black, 265, yStart)
                ' Unlike the rows above it, the email row takes vertical space only when an
                ' address exists.
                yStart += 16
            End If

            ' data e ora 
            Dim d As String = "{0:00}/{1:00}/{2:00}"
            ' The 00 format pads day and month to two digits, so day 5 of month 3 gives 05/03,
            ' while the year keeps all its digits. The hour is on the 24-hour clock.
            Dim data As String = String.Format(d, Now.Day, Now.Month, Now.Year)
            Dim ora As String = String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute)
            ' Only the English metric setting combined with the US market switches to month-first
            ' order and the culture's short time format.
            If modApp.gidMetrica = modApp.GMETRICA.EN And modApp.gidMarket = modApp.GMARKET.USA Then
                data = String.Format("{0:00}/{1:00}/{2:00}", Now.Month, Now.Day, Now.Year)
                ora = Now.ToShortTimeString
            End If
            ' Labels sit at x 155 and their values at x 265, matching the garage lines above.
            gfx.DrawString(lng_Gets(IDS.Data).ToUpper, font2, XBrushes.Black, 155, yStart)
            gfx.DrawString(data, font2, XBrushes.Black, 265, yStart)
            yStart += 16
            gfx.DrawString(lng_Gets(IDS.Ora).ToUpper, font2, XBrushes.Black, 155, yStart)
            gfx.DrawString(ora, font2, XBrushes.Black, 265, yStart)
            yStart += 16
            ' -- operator
            gfx.DrawString(lng_Gets(IDS.Operator_), font2, XBrushes.Black, 155, yStart)
            ' A Nothing vehicleData leaves the operator value blank, as the vehicle block
            ' below also tolerates it.
            If vehicleData IsNot Nothing AndAlso vehicleData.operator_ IsNot Nothing Then gfx.DrawString(vehicleData.operator_, font2, XBrushes.Black, 265, yStart)
            yStart += 15.0
            gfx.DrawLine(boxRect, 15.0, yStart, rightMargin, yStart)
            yStart += 15.0
            ' -- ac version
            gfx.DrawString("AC Unit", dataFont, XBrushes.Black, 155, yStart)
            gfx.DrawString("Version", dataFont, XBrushes.Black, 345, yStart)
            yStart += 16
            ' A Nothing unitData leaves only the headings, and the next divider follows straight
            ' after them.
            If unitData IsNot Nothing Then
                For Each unit As PelveBexReport.AcUnit In unitData
                    gfx.DrawString(unit.description, dataFont8, XBrushes.Black, 155, yStart)
                    gfx.DrawString(unit.value, dataFont8, XBrushes.Black, 345, yStart)
                    yStart += 16
                Next
            End If
            gfx.DrawLine(boxRect, 15.0, yStart, rightMargin, yStart)
            yStart += 15.0
            ' vehicle
            If vehicleData IsNot Nothing Then
                With Me.vehicleData
                    strVal = ""
                    gfx.DrawString(lng_Gets(IDS.Dati_veicolo), font2, XBrushes.Black, 155, yStart)
                    If .make IsNot Nothing Then strVal &= .make
                    If .model IsNot Nothing Then strVal &= " - " & .model
                    gfx.DrawString(strVal, font2, XBrushes.Black, 345, yStart)
                    yStart += 16
                    ' -- vin
                    gfx.DrawString("VIN ", font2, XBrushes.Black, 155, yStart)
                    If .vin IsNot Nothing Then gfx.DrawString(vehicleData.vin, font2, XBrushes.Black, 345, yStart)
                    yStart += 16
                    ' -- licence
                    gfx.DrawString(lng_Gets(IDS.Targa), font2, XBrushes.Black, 155, yStart)
                    If .plate IsNot Nothing Then gfx.DrawString(.plate, font2, XBrushes.Black, 345, yStart)
                    yStart += 16
                    ' -- km
                    gfx.DrawString(lng_Gets(IDS.Km), font2, XBrushes.Black, 155, yStart)
                    ' km is an Integer, so it is always printed, showing 0 when it was never set.
                    gfx.DrawString(CStr(vehicleData.km), font2, XBrushes.Black, 345, yStart)
                    yStart += 16
                    ' -- nome
                    gfx.DrawString(lng_Gets(IDS.Name), font2, XBrushes.Black, 155, yStart)
                    If .name IsNot Nothing Then gfx.DrawString(.name, font2, XBrushes.Black, 345, yStart)
                    yStart += 16
                    ' -- cognome
                    gfx.DrawString(lng_Gets(IDS.Surname), font2, XBrushes.Black, 155, yStart)
                    If .surname IsNot Nothing Then gfx.DrawString(.surname, font2, XBrushes.Black, 345, yStart)
                    yStart += 16
                    ' -- telefono
                    gfx.DrawString(lng_Gets(IDS.Tel), font2, XBrushes.Black, 155, yStart)
                    If .phone IsNot Nothing Then gfx.DrawString(.phone, font2, XBrushes.Black, 345, yStart)
                    yStart += 16
                    ' -- citta
                    gfx.DrawString(lng_Gets(IDS.Citta), font2, XBrushes.Black, 155, yStart)
                    If .town IsNot Nothing Then gfx.DrawString(vehicleData.town, font2, XBrushes.Black, 345, yStart)
                    yStart += 16
                    ' -- cap
                    gfx.DrawString(lng_Gets(IDS.ZipCode), font2, XBrushes.Black, 155, yStart)
                    If .zipcode IsNot Nothing Then gfx.DrawString(.zipcode, font2, XBrushes.Black, 345, yStart)
                    yStart += 16
                    ' -- email
                    gfx.DrawString("Email", font2, XBrushes.Black, 155, yStart)
                    If .email IsNot Nothing Then gfx.DrawString(.email, font2, XBrushes.Black, 345, yStart)
                End With
            End If
            yStart += 15.0
            gfx.DrawLine(boxRect, 15.0, yStart, rightMargin, yStart)
            yStart += 15.0
            ' misure
            gfx.DrawString(lng_Gets(IDS.Measurement_Result), dataFont, XBrushes.Black, 55, yStart)
            gfx.DrawString(lng_Gets(IDS.Unit_of_measurement), dataFont, XBrushes.Black, 185, yStart)
            gfx.DrawString(lng_Gets(IDS.Measure), dataFont, XBrushes.Black, 335, yStart)
            gfx.DrawString(lng_Gets(IDS.Test_result_is), dataFont, XBrushes.Black, 395, yStart)
            ' The half step puts the underline just below the heading text. Because yStart is an
            ' Integer, the 7.5 is rounded to a whole number.
            yStart += 7.5
            gfx.DrawLine(boxRect, 15.0, yStart, rightMargin, yStart)
            yStart += 15.0
            ' measuresData must not be Nothing, otherwise For Each throws and the method returns
            ' False without saving.
            For Each cMeas As PelveBexReport.Measure In measuresData
                ' Rows are drawn only while yStart is above the page bottom. Once it passes the
                ' bottom, yStart stops growing and every remaining measure is skipped, because the
                ' report never adds a second page.
                If yStart < page.Height.Value Then
                    If cMeas.description IsNot Nothing Then gfx.DrawString(cMeas.description, dataFont8, XBrushes.Black, 55, yStart)
                    If cMeas.unit IsNot Nothing Then gfx.DrawString(cMeas.unit, dataFont8, XBrushes.Black, 185, yStart)
                    If cMeas.measure IsNot Nothing Then gfx.DrawString(cMeas.measure, dataFont8, XBrushes.Black, 335, yStart)
                    If cMeas.result IsNot Nothing Then gfx.DrawString(cMeas.result, dataFont8, XBrushes.Black, 395, yStart)
                    yStart += 16
                End If
            Next
            ' The default name is written back into header so the caller can see which file was
            ' saved. A relative name resolves against the current working directory.
            Dim reportFilename As String = "testreport.pdf"
            If Me.header.reportFilename IsNot Nothing Then
                reportFilename = Me.header.reportFilename
            Else
                Me.header.reportFilename = reportFilename
            End If
            document.Save(reportFilename)
        Catch ex As Exception
            Me.errMessage = ex.Message
            Return False
        Finally
            ' Runs on both the success and the failure path, releasing the document after Save or
            ' after the exception.
            document.Dispose()
        End Try

        ' Reached only when no exception occurred, since the Catch block returns False first.
        Return True
    End Function

End Class
