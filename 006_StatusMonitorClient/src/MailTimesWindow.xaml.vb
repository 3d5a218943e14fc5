' A dialog for picking times of day, stored as minutes after midnight, from hourly slots plus any
' stored times that fall between hours. The caller passes the current selection with SetMailTimes
' before showing it, and Loaded builds the list from that selection. OK replaces the stored times
' with the selected items' values and closes with DialogResult True, after which the caller reads
' a copy through GetMailTimes.
Imports System.Windows
Imports System.Windows.Controls

Class MailTimesWindow

    ''' <summary>
    ''' A copy of the caller's list, Nothing until SetMailTimes is called.
    ''' </summary>
    Private m_MailTimes As List(Of Integer)

#Region " Constructors "

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region " Event Handlers "

    Private Sub MailTimesWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Try
            FillList()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Returns a new list, so callers cannot change the stored one. It is empty when nothing was
    ''' set.
    ''' </summary>
    Public Function GetMailTimes() As List(Of Integer)
        Dim lst As New List(Of Integer)
        Try
            If m_MailTimes IsNot Nothing Then
                lst.AddRange(m_MailTimes)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return lst
    End Function

    Public Sub SetMailTimes(lst As List(Of Integer))

        Try

            ' The existing list is reused, and a Nothing argument leaves it empty.
            If m_MailTimes Is Nothing Then
                m_MailTimes = New List(Of Integer)
            Else
                m_MailTimes.Clear()
            End If
            If lst IsNot Nothing Then
                m_MailTimes.AddRange(lst)
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try


    End Sub


    Private Sub cmdAll_Click(sender As Object, e As RoutedEventArgs) Handles cmdAll.Click

        Try

            ' FillList adds only ListBoxItem objects, so the cast in For Each holds.
            For Each lbi As ListBoxItem In lbTimes.Items

                lbi.IsSelected = True

            Next

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    Private Sub cmdNone_Click(sender As Object, e As RoutedEventArgs) Handles cmdNone.Click

        Try

            For Each lbi As ListBoxItem In lbTimes.Items

                lbi.IsSelected = False

            Next

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click

        Try

            ' Setting DialogResult closes the dialog and makes ShowDialog return False.
            Me.DialogResult = False

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click

        Try

            Dim lst As New List(Of Integer)
            Dim intVal As Integer

            For Each lbi As ListBoxItem In lbTimes.Items

                If lbi.IsSelected Then
                    ' Tag holds the minute value that FillList stored as an Integer.
                    intVal = CInt(lbi.Tag)
                    lst.Add(intVal)
                End If

            Next

            SetMailTimes(lst)
            Me.DialogResult = True

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    Private Function FillList() As Boolean

        Dim blnReturn As Boolean = True

        Try

            ' The HashSets drop duplicates, so a stored 60 does not add a second 60-minute entry.
            Dim hset As New HashSet(Of Integer)
            Dim hselected As New HashSet(Of Integer)

            'add all times
            For i = 0 To 23
                ' Hour i becomes its minute offset, from 0 up to 1380 for i = 23.
                Dim intVal As Integer = i * 60
                hset.Add(intVal)
            Next

            If m_MailTimes IsNot Nothing Then

                Dim val As Integer

                For Each val In m_MailTimes

                    hselected.Add(val)

                    ' A stored time between hours, such as 90, is added so it still appears. After
                    ' sorting it sits between 60 and 120.
                    If Not hset.Contains(val) Then
                        'also valid, but not normally shown
                        hset.Add(val)
                    End If

                Next

            End If

            Dim lst As List(Of Integer) = hset.ToList
            lst.Sort()

            For Each min As Integer In lst

                Dim strDisp As String = Settings.MailSettings.MailTimeToString(min, False)

                ' Values the formatter cannot display are skipped and reported through a False
                ' result, and the remaining entries are still added.
                If String.IsNullOrWhiteSpace(strDisp) Then
                    blnReturn = False
                    Continue For
                End If

                Dim lbi As New ListBoxItem
                lbi.Content = strDisp
                lbi.Tag = min

                ' The stored times come back pre-selected.
                If hselected.Contains(min) Then
                    'set to selected
                    lbi.IsSelected = True
                End If

                lbTimes.Items.Add(lbi)

            Next

        Catch ex As Exception
            blnReturn = False
            Trace.WriteLine(ex.ToString)
        End Try

        Return blnReturn

    End Function

#End Region

End Class
