''' <summary>
''' Language text tables. Each table is read by entry number: names are item captions, column
''' headers and titles; dialogs are message texts; keyrefs are soft-key captions; values are
''' option value texts; titles are menu titles. The constructor sizes every table with empty
''' texts, and loadbasicenglish fills the entries the program reads with plain English.
''' </summary>
Public Class classlang
    Public code As String = ""
    Public version As String = ""
    Public revision As String = ""

    Public names() As String
    Public dialogs() As String
    Public keyrefs() As String
    Public values() As String
    Public titles() As String

    Public Sub New()
        ' Sized to the highest entry used + 1. Unused entries stay empty.
        names = emptytable(419)
        dialogs = emptytable(708)
        keyrefs = emptytable(52)
        values = emptytable(182)
        titles = emptytable(36)
    End Sub

    Private Shared Function emptytable(ByVal size As Integer) As String()
        Dim table(size - 1) As String
        For i As Integer = 0 To size - 1
            table(i) = ""
        Next
        Return table
    End Function

    ''' <summary>
    ''' Long messages are held as consecutive dialog entries. This joins count entries starting at
    ''' index with a space, so the message box can wrap the text as one paragraph.
    ''' </summary>
    Public Function dialogsnext(ByVal index As Integer, ByVal count As Integer) As String
        Return String.Join(" ", dialogs, index, count)
    End Function

    ''' <summary>
    ''' The soft-key captions of the given entries, joined with commas in the form msgpopup takes,
    ''' e.g. {18, 19} gives "Yes,No".
    ''' </summary>
    Public Function keyrefsmuli(ByVal indexes() As Integer) As String
        Dim captions(indexes.Length - 1) As String
        For i As Integer = 0 To indexes.Length - 1
            captions(i) = keyrefs(indexes(i))
        Next
        Return String.Join(",", captions)
    End Function

    Public Sub loadbasicenglish()
        code = "EN"
        version = "01"
        revision = "A"

        ' Menu item names are also the keys the menus dispatch on, so those within one menu must
        ' differ.
        names(13) = "Saved Results"
        names(22) = "Temperature Stability"
        names(27) = "Resolution"
        names(50) = "Scale"
        names(51) = "Temp. Compensation"
        names(52) = "Cell Temperature"
        names(53) = "Stability"
        names(54) = "Limits"
        names(59) = "Change PIN"
        names(61) = "Delete Method"
        names(68) = "Tolerance (°C)"
        names(76) = "Name:"
        names(84) = "Confirm new PIN"
        names(88) = " of "
        names(89) = "Time:"
        names(101) = "Enter value:"
        names(120) = "Please Wait"
        names(130) = "Preparing..."
        names(131) = "Off"
        names(136) = "Date:"
        names(138) = "Method: "
        names(160) = "User name"
        names(165) = "New User"
        names(170) = "Advanced"
        names(175) = "Multiplier"
        names(176) = "Range"
        names(177) = "Concentration (%)"
        names(179) = "Specific Rotation"
        names(180) = "Dry Substance (%)"
        names(181) = "Lower Angle"
        names(182) = "Upper Angle"
        names(183) = "Factor"
        names(184) = "Concentration (g/100ml)"
        names(196) = "System Log"
        names(199) = "User type"
        names(234) = "Wavelength"
        names(235) = "Scans"
        names(237) = "Number of readings:"
        names(297) = "Service inspection"
        names(299) = "overdue"
        names(300) = "due soon"
        names(303) = "Exporting "
        names(310) = "Moisture (%)"
        names(329) = "Tube Length"
        ' Hour, minute and second letters: characters 1 and 2 follow the lamp warm-up minutes
        ' and seconds.
        names(348) = "hms"
        names(379) = "Comment"
        names(380) = "Signatures"
        names(381) = "Submitter"
        names(382) = "Reviewer"
        names(383) = "Approver"
        names(384) = "Sign Result"
        names(385) = "Result"
        names(386) = "Sign"
        names(391) = "Active"
        names(395) = "Select User Type"
        names(396) = "Full name"
        names(414) = "Change Password"
        names(416) = "New password"
        names(417) = "Confirm password"
        names(418) = "Deleting"

        dialogs(1) = "Enter PIN"
        dialogs(2) = "Delete this method?"
        dialogs(4) = "This name is already in use."
        dialogs(5) = "This PIN is already in use. Please enter a different PIN."
        dialogs(6) = "The PINs do not match. Please try again."
        dialogs(9) = "Attention"
        dialogs(123) = "Enter new PIN"
        dialogs(124) = "A PIN of all zeros turns off the PIN for "
        dialogs(125) = "the administrator."
        dialogs(126) = "the operator."
        dialogs(144) = "Wrong user name or PIN."
        dialogs(145) = "Access denied."
        dialogs(147) = "User {0} has no PIN yet. "
        dialogs(148) = "Please set a new PIN."
        dialogs(195) = "This user is locked out. Please contact the administrator."
        dialogs(197) = "Your PIN has expired. Please enter a new PIN."
        dialogs(199) = "This PIN has been used before."
        dialogs(200) = "Please choose a different PIN."
        dialogs(282) = "Export failed. Check the USB memory stick and try again."
        ' "seconds" is replaced by "second" when one is left.
        dialogs(294) = "Stabilising: {0} seconds left"
        dialogs(295) = "Waiting {0} seconds before checking the temperature"
        dialogs(296) = "Temperature within ±{0} °C: {1} of {2} readings"
        dialogs(297) = "the calibrator."
        dialogs(383) = "Swipe to continue"
        dialogs(432) = "Touch here for details."
        dialogs(492) = "Shutting down, please wait..."
        dialogs(613) = "Does the result pass or fail?"
        dialogs(615) = "A different user logged in."
        dialogs(616) = "Only the user who is already logged in"
        dialogs(617) = "can sign this result."
        dialogs(631) = "The password must have at least {0} characters."
        dialogs(633) = "PIN changed."
        dialogs(634) = "The password is not complex enough."
        dialogs(635) = "Use upper and lower case letters, digits and symbols."
        dialogs(637) = "The system log is full."
        dialogs(638) = "No more events can be recorded"
        dialogs(639) = "until old entries are exported"
        dialogs(640) = "and deleted."
        dialogs(642) = "Export the data to a USB memory stick"
        dialogs(643) = "and then delete it to free space."
        dialogs(645) = "The system log is nearly full."
        dialogs(646) = "Only a few more events"
        dialogs(647) = "can be recorded."
        dialogs(649) = "The saved results memory is full."
        dialogs(650) = "No more results can be saved"
        dialogs(651) = "until old results are exported"
        dialogs(652) = "and deleted."
        dialogs(654) = "The saved results memory is nearly full."
        dialogs(655) = "Only a few more results"
        dialogs(656) = "can be saved."
        dialogs(681) = "Marking results as exported"
        dialogs(698) = "Please note:"
        dialogs(700) = "The submitter and reviewer have not signed."
        dialogs(701) = "Your signature will be used for them too. Continue?"
        dialogs(703) = "The reviewer has not signed."
        dialogs(704) = "Your signature will be used for the reviewer too. Continue?"
        dialogs(706) = "The submitter has not signed."
        dialogs(707) = "Your signature will be used for the submitter too. Continue?"

        keyrefs(1) = "Quit"
        keyrefs(16) = "OK"
        keyrefs(17) = "Cancel"
        keyrefs(18) = "Yes"
        keyrefs(19) = "No"
        keyrefs(35) = "Home"
        keyrefs(50) = "Pass"
        keyrefs(51) = "Fail"

        ' 0/1 and 2/3 are two-choice settings read as 0 + setting and 2 + setting.
        values(0) = "Off"
        values(1) = "On"
        values(2) = "No"
        values(3) = "Yes"
        values(7) = "None"
        ' Method resolution 0 to instrument.maxresol (2).
        values(23) = "Low"
        values(24) = "Medium"
        values(25) = "High"
        values(35) = "Add"
        ' Limit parameter (reading, temperature, quality) as written to result files.
        values(36) = "reading"
        values(37) = "temperature"
        values(38) = "quality"
        ' Stability mode 0 to 2 as written to result files; 42 is also the seconds caption.
        values(41) = "none"
        values(42) = "seconds"
        values(43) = "temperature"
        values(44) = "Temperature"
        values(76) = "Other..."
        ' Limit parameter (reading, temperature, quality) in the limits list.
        values(87) = "Reading"
        values(88) = "Temperature"
        values(89) = "Quality"
        ' Method range 0 to 6: the angle window the reading is moved into.
        values(90) = "-360° to -180°"
        values(91) = "-270° to -90°"
        values(92) = "-180° to 0°"
        values(93) = "-90° to +90°"
        values(94) = "0° to +180°"
        values(95) = "+90° to +270°"
        values(96) = "+180° to +360°"
        ' Stability mode list: none, time (mode 1), then values(44) for temperature (mode 2).
        values(127) = "None"
        values(128) = "Time"
        values(157) = "Not used"
        values(181) = "Not signed"

        titles(35) = "Method Settings"
    End Sub
End Class
