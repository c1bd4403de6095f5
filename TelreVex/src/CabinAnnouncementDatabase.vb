' Serves announcement texts by key and language from an XML file beside the application. The file
' is read once on first use, under a lock, into a case-insensitive map from key to a
' case-insensitive map from language to text. A lookup for a language that has no text falls back
' to English, and anything still missing returns an empty string.
Imports System.IO

Public Class CabinAnnouncementDatabase

    Private Shared ReadOnly fobjLock As New Object()
    ''' <summary>
    ''' Set only after a complete load, so a load that throws leaves it False and the next GetText
    ''' tries again.
    ''' </summary>
    Private Shared fbolLoaded As Boolean = False

    ''' <summary>
    ''' Outer keys are announcement keys and inner keys are language codes, both compared ignoring
    ''' case.
    ''' </summary>
    Private Shared ReadOnly fdictAnnouncements As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    Private Shared ReadOnly fstrXmlPath As String =
        Path.Combine(AppContext.BaseDirectory, "Announcements", "CabinAnnouncements.xml")

    Private Shared Sub EnsureLoaded()

        ' The check outside the lock skips locking once the data is loaded; the repeat inside the
        ' lock stops a second thread from loading again after it waited.
        If fbolLoaded = True Then
            Exit Sub
        End If

        SyncLock fobjLock

            If fbolLoaded = True Then
                Exit Sub
            End If

            ' A missing or malformed file surfaces as an exception from GetText, not as an empty
            ' result.
            If File.Exists(fstrXmlPath) = False Then
                Throw New FileNotFoundException("CabinAnnouncements.xml wurde nicht gefunden.", fstrXmlPath)
            End If

            ' Clearing first discards leftovers from an earlier attempt that failed partway.
            fdictAnnouncements.Clear()

            Dim xdoc As XDocument = XDocument.Load(fstrXmlPath)

            Dim xRoot As XElement = xdoc.Root
            If xRoot Is Nothing Then
                Throw New InvalidDataException("CabinAnnouncements.xml enthält kein gültiges Root-Element.")
            End If

            For Each xAnnouncement As XElement In xRoot.Elements("Announcement")

                ' Reads the attribute as a string, which is Nothing when the attribute is absent,
                ' so keyless announcements are skipped.
                Dim lstrKey As String = CStr(xAnnouncement.Attribute("key"))

                If String.IsNullOrWhiteSpace(lstrKey) Then
                    Continue For
                End If

                Dim dictTexts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

                For Each xText As XElement In xAnnouncement.Elements("Text")

                    Dim lstrLanguage As String = CStr(xText.Attribute("lang"))
                    If String.IsNullOrWhiteSpace(lstrLanguage) Then
                        Continue For
                    End If

                    Dim lstrText As String = xText.Value.Trim()
                    If String.IsNullOrWhiteSpace(lstrText) Then
                        Continue For
                    End If

                    ' A repeated language inside one announcement overwrites the earlier text, so
                    ' the last one in the file wins.
                    dictTexts(lstrLanguage.Trim()) = lstrText

                Next

                ' Announcements with no usable text are not stored, so GetText reports them as
                ' unknown; a repeated key replaces the earlier entry.
                If dictTexts.Count > 0 Then
                    fdictAnnouncements(lstrKey.Trim()) = dictTexts
                End If

            Next

            fbolLoaded = True

        End SyncLock

    End Sub

    Public Shared Function GetText(
                        lstrKey As String,
                        lstrLanguage As String
                    ) As String

        ' Loading happens before argument checks, so even a blank key can raise a file error on
        ' the first call.
        EnsureLoaded()

        If String.IsNullOrWhiteSpace(lstrKey) Then
            Return String.Empty
        End If

        If String.IsNullOrWhiteSpace(lstrLanguage) Then
            lstrLanguage = "en"
        End If

        lstrKey = lstrKey.Trim()
        lstrLanguage = lstrLanguage.Trim().ToLowerInvariant()

        Dim dictTexts As Dictionary(Of String, String) = Nothing
        ' The key is trimmed here to match the trimmed keys stored during loading.
        If fdictAnnouncements.TryGetValue(lstrKey, dictTexts) = False Then
            Return String.Empty
        End If

        Dim lstrText As String = Nothing
        If dictTexts.TryGetValue(lstrLanguage, lstrText) = True Then
            Return lstrText
        End If

        ' English is the fallback language, e.g. a request for "it" with only "de" and "en" texts
        ' returns the "en" text.
        If dictTexts.TryGetValue("en", lstrText) = True Then
            Return lstrText
        End If

        Return String.Empty

    End Function

End Class
