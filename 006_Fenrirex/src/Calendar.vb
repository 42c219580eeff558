Imports System.Globalization
Imports System.Threading
Imports Fenrirex.Logfile

Public Class Calendar

    ''' <summary>
    ''' Only acts when the current thread's calendar is not Gregorian; the replacement goes to
    ''' DefaultThreadCurrentCulture, which applies to threads that have not set their own culture.
    ''' log may be Nothing, which skips all logging.
    ''' </summary>
    Public Shared Sub SetGregorianCalendar(log As Logfile)

        ' Note Microsoft transition the calendar setting in different patches from yyyMM to use 
        ' gregorian dates to thai dates (also know as buddist) so we need to set the calenders
        ' to ensure solution consistency

        ' This has been cause in recent updates.

        ' getting round the problem -- http://stackoverflow.com/questions/5527229/turkish-calendar
        If log IsNot Nothing Then log.AddHeader2("SetGregorianCalendar")

        ' Compares the short type name, so only the exact GregorianCalendar type counts as
        ' Gregorian.
        Dim CalName As String = Thread.CurrentThread.CurrentCulture.DateTimeFormat.Calendar.GetType().Name
        If log IsNot Nothing Then log.AddText("Current calendar type: " & CalName, True, "SetGregorianCalendar")

        If CalName <> "GregorianCalendar" Then

            ' Create the culture 
            ' currently we use "en-GB" which uses the gregorian calendar
            If log IsNot Nothing Then log.AddText("Creating en-GB culture", True, "SetGregorianCalendar")
            ' en-GB also brings its own number and date formats, such as day/month/year order, not
            ' just the calendar.
            Dim culture As CultureInfo = CultureInfo.CreateSpecificCulture("en-GB")

            If log IsNot Nothing Then log.AddText("Setting culture on thread", True, "SetGregorianCalendar")

            ' Tell all future threads to use the specific gregorian culture
            CultureInfo.DefaultThreadCurrentCulture = culture

            If log IsNot Nothing Then log.AddText("New calendar type: " & Thread.CurrentThread.CurrentCulture.DateTimeFormat.Calendar.GetType().Name, True, "SetGregorianCalendar")
        End If

        If log IsNot Nothing Then log.AddLineBlank()

    End Sub

    ''' <summary>
    ''' Same as SetGregorianCalendar for the UI culture, which decides which localised resources are
    ''' loaded.
    ''' </summary>
    Public Shared Sub SetGregorianCalendarUI(log As Logfile)

        ' Note Microsoft transition the calendar setting in different patches from yyyMM to use 
        ' gregorian dates to thai dates (also know as buddist) so we need to set the calenders
        ' to ensure solution consistency

        ' This has been cause in recent updates.

        ' getting round the problem -- http://stackoverflow.com/questions/5527229/turkish-calendar
        If log IsNot Nothing Then log.AddHeader2("SetGregorianCalendarUI")

        Dim CalName As String = Thread.CurrentThread.CurrentUICulture.DateTimeFormat.Calendar.GetType().Name
        If log IsNot Nothing Then log.AddText("Current calendar type: " & CalName, True, "SetGregorianCalendarUI")

        If CalName <> "GregorianCalendar" Then

            ' Create the culture 
            ' currently we use "en-GB" which uses the gregorian calendar
            If log IsNot Nothing Then log.AddText("Creating en-GB culture", True, "SetGregorianCalendarUI")
            Dim culture As CultureInfo = CultureInfo.CreateSpecificCulture("en-GB")

            If log IsNot Nothing Then log.AddText("Setting culture on UI thread", True, "SetGregorianCalendarUI")
            ' Tell all future threads to use the specific gregorian culture
            CultureInfo.DefaultThreadCurrentUICulture = culture

            If log IsNot Nothing Then log.AddText("New calendar type: " & Thread.CurrentThread.CurrentUICulture.DateTimeFormat.Calendar.GetType().Name, True, "SetGregorianCalendarUI")
        End If

        If log IsNot Nothing Then log.AddLineBlank()

    End Sub

End Class
