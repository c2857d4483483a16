' Exposes the designer's current selections as read-only properties, fills the context help area
' for each column type, and routes control events into a small set of refresh routines. A click on
' a data-type radio button runs ReviewEnabling, OnDataTypeChanged, SetHelpFromSelectedType and
' OnFormatAssumptionsCompromized in turn, though the first two swap places in some handlers.
' Handlers that change only a mode (caption, input, managed grid, reference element type) skip
' OnDataTypeChanged and call only ReviewEnabling and OnFormatAssumptionsCompromized. Events raised
' by c_TermRow and c_TermEdit call OnDataTypeChanged and OnFormatAssumptionsCompromized. Switching
' the reference list type or toggling the table option first resets c_TermRow with an empty term
' and format.
Option Explicit On 

Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.UI_Help.modHelp
Imports IXTETO.UI_Page

Namespace UI_IntegralDd
    Friend Partial Class WPropertyDesign
        Inherits CMargined

#Region "Properties & Events"


        ''' <summary>
        ''' Returns the field definition picked in c_cbManagedFields, or Nothing when no item is
        ''' selected. The item is an Object, so it is converted to CFieldDef at run time, and a
        ''' selected item of any other type would raise an InvalidCastException.
        ''' </summary>
        Public ReadOnly Property p_fdBoundManagedField() As IXTETO.Element.CFieldDef
            Get
                Dim fd As IXTETO.Element.CFieldDef
                ' An empty selection is checked first so that the result is Nothing rather than a
                ' failed conversion.
                If Not c_cbManagedFields.SelectedItem Is Nothing Then
                    fd = c_cbManagedFields.SelectedItem
                Else
                    fd = Nothing
                End If
                Return fd
            End Get
        End Property
        'Is the term a straigt calculation
        Public ReadOnly Property p_bIsCalcField() As Boolean
            Get
                ' True when either the calculated value or the virtual table radio button is
                ' checked. Or evaluates both operands, which costs nothing here because both are
                ' plain Checked reads.
                Return (c_rbCalcualtedValue.Checked Or c_rbVirtualTable.Checked)
            End Get
        End Property
        'Is the current task used for a calculation (the source of the cells values)
        Public ReadOnly Property p_bIsCalculation() As Boolean
            Get
                ' Reads the same two radio buttons with the same expression, so it always returns
                ' the same value as p_bIsCalcField.
                Return (c_rbCalcualtedValue.Checked Or c_rbVirtualTable.Checked)
            End Get
        End Property


#End Region

#Region "User Interface"

#Region "Help"


        'Set the context help text
        Private Sub SetHelp(ByVal HelpType As EHelpType)
            ' Links are cleared before the Select so the ones from the previously shown type never
            ' build up. The cases for Bool, D8, Duration, Float, Int, Str, Title, CompositeList
            ' and Id add no link, so after one of those the panel stays empty.
            c_HelpLinksPanel.ClearHelpLinks()
            ' A HelpType with no matching case leaves both labels holding the previous type's text
            ' while the links are still cleared.
            Select Case HelpType
                Case EHelpType.Calc
                    ' Each case writes the type title to c_lbTypeSelected and then builds the body
                    ' in c_lbContextHelp. The first line is assigned with = to replace the old
                    ' text, and later lines are appended with &=.
                    c_lbTypeSelected.Text = "Derived Value"
                    ' Two vbNewLine appends between sentences put a blank line between paragraphs,
                    ' and every case follows this pattern.
                    c_lbContextHelp.Text = "Advanced column type -" & vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "This is a calculation based on the row it sits in and the data base in general."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "This calculation is available in ALL views of the row."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "The result of the calculation can be formatted using the format tab. First enter your expression then go to the format tab."
                    ' Each AddHelpLink call passes one of the k_link constants, which ties the
                    ' type to its longer help entry.
                    c_HelpLinksPanel.AddHelpLink(k_linkdescHelpLink_DataDesing_CalcProp_Intro)

                Case EHelpType.RefList
                    c_lbTypeSelected.Text = "List of Shortcuts."
                    c_lbContextHelp.Text = "A list of shortcuts is a Table where each row is a shortcut to a row in another table."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "The shortcuts appear as the rows they represent and alterations made to the rows will appear in the actual row."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "Deleting rows from a shortcut list will not affect the rows referred to, it just removes the shortcut from the list."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "The format tab can be used to add a drop down list of available rows to make adding rows easier for the user."
                    c_HelpLinksPanel.AddHelpLink(k_linkdescHelpLink_RefList)

                Case EHelpType.Table
                    c_lbTypeSelected.Text = "Table"
                    c_lbContextHelp.Text = "A 'Table' holds a list of things of the same type (like Projects or Meetings etc).  Each row holds one thing."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "Each column represents a piece of information (E.G. Size or Name etc...) about the things stored in the table "
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "For your first Table allow a new row type to be created.   Later on you can reuse row types."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "If you add a column of Tables to a table then each row will have its own sub table."
                    c_HelpLinksPanel.AddHelpLink(k_linkdescHelpLink_TableColumn)

                Case EHelpType.File
                    c_lbTypeSelected.Text = "File"
                    c_lbContextHelp.Text = "A 'File' Cell holds an embedded file (e.g. sound file, word processor file etc...). Any kind of file can be stored on the database this way."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "An embedded file can be copied onto a user's machine and read or edited."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "There is checkin/out control on such files so that two users can not edit the same file at the same time."
                    c_HelpLinksPanel.AddHelpLink(k_linkDescHelpLink_File_Intro)

                Case EHelpType.DocText
                    c_lbTypeSelected.Text = "Rich Text"
                    c_lbContextHelp.Text = "A Rich Text 'Cell' is only visible when a row is displayed as a page."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "Rich text contains text, pictures and tables(text only) which can be formatted like a word processor."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "Things which can be changed include font, colour, font size, paragraph bullets , paragraph indenting etc..."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "To show a row as a page double click on the leftmost, darkened cell."
                    c_HelpLinksPanel.AddHelpLink(k_linkDescHelpLink_DocText_Intro)

                Case EHelpType.AggReference
                    c_lbTypeSelected.Text = "Reference"
                    c_lbContextHelp.Text = "A Reference is a link to another row a bit like a hyperlink."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "References allow calculations to read values from the row referenced. They also allow the user to quickly browse to another row (as a page.)"
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "You must specify which type of row can be referenced by the cells in the column."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "Use the Format tab to specify a set of rows which appear in a drop down menu for the user to select from."
                    c_HelpLinksPanel.AddHelpLink(k_linkdescHelpLink_AgrRef_Intro)

                Case EHelpType.Bool
                    c_lbTypeSelected.Text = "Logical Flag"
                    c_lbContextHelp.Text = "Logical values can only be TRUE or FALSE."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    ' Bool has no AddHelpLink call, so only the two-paragraph text is shown.
                    c_lbContextHelp.Text &= "You can use the Format tab to map these to any two words. E.g. ON/OFF or Yes/No"

                Case EHelpType.D8
                    c_lbTypeSelected.Text = "Date"
                    c_lbContextHelp.Text = "This type identifies a point in time. You can specify Year Month Day Hour Minute Second and points of a second."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    ' The date case adds no link, so the panel stays cleared after the
                    ' ClearHelpLinks call at the top.
                    c_lbContextHelp.Text &= "The formatting tab has a lot of preset formats.  You can also turn the date and time elements off independently if you are only interested in one of them."

                Case EHelpType.Duration
                    c_lbTypeSelected.Text = "Duration"
                    c_lbContextHelp.Text = "This type identifies a period of time. The units of time available are week, day, hour, minute, second and points of a second."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "The formatting tab lets you control which units are included and weather or not they are abbreviated."

                Case EHelpType.Enumeration
                    'what is an enum
                    c_lbTypeSelected.Text = "Enumeration"
                    'enums represent a range of values but users 
                    'want to see a name.  
                    'to show a name put the name in the terms value 
                    'name box.  some times it just repeats what is 
                    'in the box you may chose that name to indicate 
                    'the value or you could ingore that name and use some other name.
                    c_lbContextHelp.Text = "An enumeration is a list of constants. i.e. a list of words representing numbers."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "This allows the user to see a drop down menu of words he/she understands without caring about the number they represent."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    ' The text sets out the rules for entering enumeration values, but SetHelp
                    ' only displays them and nothing here checks them.
                    c_lbContextHelp.Text &= "Enter the values as - word space number. The numbers do not have to be different."
                    c_lbContextHelp.Text &= vbNewLine
                    ' Only one vbNewLine comes before this paragraph, so it follows the previous
                    ' line with no blank line between them.
                    c_lbContextHelp.Text &= "You do not have to specify a number for the values but if you do so for one then you must specify a number for all."
                    c_HelpLinksPanel.AddHelpLink(k_linkDescHelpLink_Enumeration_Intro)

                Case EHelpType.Float
                    c_lbTypeSelected.Text = "Number"
                    c_lbContextHelp.Text = "A negative or positive number with or without digits after the decimal point."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "The formatting tab lets you format the number in lots of powerful ways with many presets as well as manual properties."

                Case EHelpType.Int
                    c_lbTypeSelected.Text = "Integer"
                    c_lbContextHelp.Text = "A negative or positive integer.  An integer is a whole number with no decimal point."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "The formatting tab lets you format the number in lots of powerful ways with many presets as well as manual properties."

                Case EHelpType.Str
                    c_lbTypeSelected.Text = "Text"
                    c_lbContextHelp.Text = "Simplest of all.  This is a piece of text.  The only complication is that you have to specify a maximum length for the text."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "Changing this length later will effectively delete all values in the column."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "You can use the formatting tab to chose weather the text is edited in a single line or multi line edit control."

                Case EHelpType.Title
                    c_lbTypeSelected.Text = "Title"
                    ' The case is named Title, but the displayed heading is also "Title".
                    c_lbContextHelp.Text = "A title is a text value which is used to represent the row whenever it is referred to in the interface. E.g. in the tree on the left."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    ' The 64-character limit appears only in the help text and is not applied in
                    ' this method.
                    c_lbContextHelp.Text &= "The text is limited to 64 characters long."

                Case EHelpType.SpinTable
                    c_lbTypeSelected.Text = "Spin Table"
                    c_lbContextHelp.Text = "A spin table holds no data. It is a report generated from a list of rows which you specify via an expression."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    ' This line ends with vbCrLf and is followed by one vbNewLine, which gives the
                    ' same blank-line spacing as the double vbNewLine in other places.
                    c_lbContextHelp.Text &= "Spin tables are easy and very powerful when you know how they work but it takes a little bit of getting into." & vbCrLf
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "Each row and column has a condition expression associated with it.  Each cell counts the number of rows in its list for which both row and column conditions are true."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "See the help link for a longer explanation."
                    c_HelpLinksPanel.AddHelpLink(k_linkdescHelpLink_SpinTables)

                Case EHelpType.CompositeList
                    c_lbTypeSelected.Text = "Composite List"
                    c_lbContextHelp.Text = "If you have a table of projects and each project has a table of tasks then you can create a composite lists of 'ALL the tasks in ALL the projects'."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "If each task had a list of 'Issues' then you could make a composite list of  'ALL the issues in ALL the tasks in ALL the projects' etc,,,"
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "These are very useful for gathering data together into one table then filtering it and sorting it by criteria unrelated to where it came from such as 'completion state' for tasks."

                Case EHelpType.Id
                    c_lbTypeSelected.Text = "ID"
                    ' The ID rules here are displayed text only, and SetHelp neither assigns nor
                    ' checks IDs.
                    c_lbContextHelp.Text = "Every row has a unique ID number (starting from 0) which is given to it when the row is created and stays with it as long as it exists.  If the row is deleted and the deletion is undone then the ID will be recovered along with the row,"
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "If the row is deleted and the deletion is not undone then the ID will NEVER be used again for a row of that type."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "A column/paragraph of this type lets you see the ID and is always called 'ID'."

                Case EHelpType.ViewCalc
                    c_lbTypeSelected.Text = "Local Derived Value"
                    c_lbContextHelp.Text = "This is a calculation based on the row it sits in and the data base in general."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    ' The heading "Local Derived Value" and this text set ViewCalc apart from the
                    ' Calc case. Both cases share the sentence about formatting but link to
                    ' different help entries.
                    c_lbContextHelp.Text &= "The resultant value can be seen ONLY in the view in which it was created and will only be available to calculations also in this view."
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= vbNewLine
                    c_lbContextHelp.Text &= "The result of the calculation can be formatted using the format tab. First enter your expression then go to the format tab."
                    c_HelpLinksPanel.AddHelpLink(k_linkdescHelpLink_Calculation_ViewItem)

            End Select
        End Sub

#End Region

#Region "Data Type select"
        ''' <summary>
        ''' The Handles clause, not the method name, binds this handler to
        ''' c_rbCalcualtedValue.Click. Because p_bIsCalcField and p_bIsCalculation read that button,
        ''' ReviewEnabling runs after the button is checked and before the parent is told.
        ''' </summary>
        Private Sub c_rbDerviedValue_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbCalcualtedValue.Click
            Call ReviewEnabling()

            'Now we know what we can do notify the parent that the data type has changed.
            Call OnDataTypeChanged()

            ' Help is refreshed after the data type change has been raised, and the format notice
            ' comes last.
            Call SetHelpFromSelectedType()
            Call OnFormatAssumptionsCompromized()

        End Sub

        ''' <summary>
        ''' This handler calls OnDataTypeChanged before ReviewEnabling, the reverse of the order in
        ''' the derived value, flag and integer handlers. Reordering either group changes what each
        ''' routine sees when it runs.
        ''' </summary>
        Private Sub c_rbDateTime_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbDateTime.Click
            Call OnDataTypeChanged()
            Call ReviewEnabling()
            Call SetHelpFromSelectedType()
            Call OnFormatAssumptionsCompromized()
        End Sub

        ''' <summary>
        ''' Uses the same order as the date handler, with OnDataTypeChanged before ReviewEnabling.
        ''' </summary>
        Private Sub c_rbDuration_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbDuration.Click
            Call OnDataTypeChanged()
            Call ReviewEnabling()
            Call SetHelpFromSelectedType()
            Call OnFormatAssumptionsCompromized()
        End Sub

        ''' <summary>
        ''' Uses the same order as the date and duration handlers, with OnDataTypeChanged before
        ''' ReviewEnabling.
        ''' </summary>
        Private Sub c_rbEmbededFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbEmbededFile.Click
            Call OnDataTypeChanged()
            Call ReviewEnabling()
            Call SetHelpFromSelectedType()
            Call OnFormatAssumptionsCompromized()
        End Sub

        ''' <summary>
        ''' Calls ReviewEnabling first, and then the data type change, the help and the format
        ''' notice.
        ''' </summary>
        Private Sub c_rbFlag_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbFlag.Click
            Call ReviewEnabling()
            Call OnDataTypeChanged()
            Call SetHelpFromSelectedType()
            Call OnFormatAssumptionsCompromized()
        End Sub

        ''' <summary>
        ''' Same four calls in the same order as the flag handler.
        ''' </summary>
        Private Sub c_rbInteger_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbInteger.Click
            Call ReviewEnabling()
            Call OnDataTypeChanged()
            Call SetHelpFromSelectedType()
            Call OnFormatAssumptionsCompromized()

        End Sub

        ''' <summary>
        ''' The Click event comes after c_rbTable_CheckedChanged below, which has already reset
        ''' c_TermRow by the time these calls run.
        ''' </summary>
        Private Sub c_rbTable_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbTable.Click
            'must do formatting first
            Call ReviewEnabling()
            Call OnDataTypeChanged()
            Call SetHelpFromSelectedType()
            Call OnFormatAssumptionsCompromized()
        End Sub

        ''' <summary>
        ''' Same four calls in the same order as the integer handler.
        ''' </summary>
        Private Sub c_rbNumber_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbNumber.Click
            Call ReviewEnabling()
            Call OnDataTypeChanged()
            Call SetHelpFromSelectedType()
            Call OnFormatAssumptionsCompromized()
        End Sub

        ''' <summary>
        ''' Calls the same routines in the same order as the number handler.
        ''' c_cmRefElementType_SelectedValueChanged also reacts to reference types once this
        ''' selection is made.
        ''' </summary>
        Private Sub c_rbReference_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbReference.Click
            Call ReviewEnabling()
            Call OnDataTypeChanged()
            Call SetHelpFromSelectedType()

            Call OnFormatAssumptionsCompromized()
        End Sub

        ''' <summary>
        ''' Calls ReviewEnabling, OnDataTypeChanged, SetHelpFromSelectedType and
        ''' OnFormatAssumptionsCompromized, in that order.
        ''' </summary>
        Private Sub c_rbRichText_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbRichText.Click
            Call ReviewEnabling()
            Call OnDataTypeChanged()
            Call SetHelpFromSelectedType()
            Call OnFormatAssumptionsCompromized()
        End Sub

        ''' <summary>
        ''' Same order as the rich text handler.
        ''' </summary>
        Private Sub c_rbText_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbText.Click
            Call ReviewEnabling()
            Call OnDataTypeChanged()
            Call SetHelpFromSelectedType()
            Call OnFormatAssumptionsCompromized()
        End Sub

        ''' <summary>
        ''' CheckedChanged fires when the caption option is checked and again when another option
        ''' unchecks it, so the enabling review also runs when the user leaves the caption type. A
        ''' click that checks it runs this handler and c_rbCaption_Click, so ReviewEnabling and
        ''' OnFormatAssumptionsCompromized run twice.
        ''' </summary>
        Private Sub c_rbCaption_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbCaption.CheckedChanged
            Call ReviewEnabling()
            Call OnFormatAssumptionsCompromized()
        End Sub

        ''' <summary>
        ''' Only the Click handler raises OnDataTypeChanged and refreshes help for the caption type,
        ''' because CheckedChanged also fires on uncheck.
        ''' </summary>
        Private Sub c_rbCaption_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbCaption.Click
            Call ReviewEnabling()
            Call OnDataTypeChanged()
            Call SetHelpFromSelectedType()
            Call OnFormatAssumptionsCompromized()
        End Sub

#End Region

#Region "Low level event handling"
        'term has changed selectable information
        Private Sub c_TermEditRowEwvent(ByVal sender As Object, ByVal ev As general.CEventArgs_val) Handles c_TermRow.Event_CalculationInvalidated1
            ' Bound to c_TermRow.Event_CalculationInvalidated1. The handler does not call
            ' ReviewEnabling and does not refresh help, so enabling and help text stay as they
            ' were.
            Call OnDataTypeChanged()
            Call OnFormatAssumptionsCompromized()
        End Sub

        'The calculation has changed
        Private Sub c_TermEdit_Event_CalculationInvalidated1(ByVal sender As Object, ByVal ev As general.CEventArgs_val) Handles c_TermEdit.Event_CalculationInvalidated1
            ' Does the same work as the c_TermRow handler above, but for c_TermEdit's event, so a
            ' change from either term source raises both notices.
            Call OnDataTypeChanged()
            Call OnFormatAssumptionsCompromized()
        End Sub

        Private Sub c_cbRefListType_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbRefListType.SelectedValueChanged
            ' The term and format are replaced with Nothing and an empty string before the
            ' enabling review, so ReviewEnabling never sees a term built for the previous list
            ' type.
            c_TermRow.SetTermAndFormatWithoutRecalc(Nothing, "")

            'dont reevalue colextern or data type 
            Call ReviewEnabling()
            Call OnFormatAssumptionsCompromized()
        End Sub

        Private Sub c_cmRefElementType_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cmRefElementType.SelectedValueChanged
            ' Only AggReference and CompRefCol react to the element type. For any other p_edt the
            ' handler does nothing, so changing this combo while another type is active has no
            ' effect.
            If p_edt = EDataType.AggReference Or p_edt = EDataType.CompRefCol Then
                Call ReviewEnabling()
                Call OnFormatAssumptionsCompromized()
            End If
        End Sub

        ''' <summary>
        ''' CheckedChanged fires both when the table option is checked and when it is unchecked, so
        ''' the term row is reset on entering and on leaving the table type.
        ''' </summary>
        Private Sub c_rbTable_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbTable.CheckedChanged

            'new term created
            c_TermRow.SetTermAndFormatWithoutRecalc(Nothing, "")

            ' Only the format notice is raised here. The enabling review and data type change for
            ' a table come from c_rbTable_Click.
            Call OnFormatAssumptionsCompromized()
        End Sub

        Private Sub c_cbVisibility_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbVisibility.SelectedValueChanged
            ' Keeps the displayed Text rather than SelectedValue, and updates it on every
            ' selection change, including selections made by code.
            m_sVisibilityLastSet = c_cbVisibility.Text
        End Sub

#End Region

#Region "Comand buttons"
        Private Sub c_btnAdvancedRowType_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnAdvancedRowType.Click
            ' The advanced row type button only switches the row display state and raises no data
            ' type or format notice.
            Call SwitchRowDisplayState()
        End Sub
#End Region

        ''' <summary>
        ''' Fires on both check and uncheck of the input option, so enabling is reviewed and the
        ''' format notice raised whenever input mode is entered or left.
        ''' </summary>
        Private Sub c_rbInput_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbInput.CheckedChanged
            Call ReviewEnabling()
            Call OnFormatAssumptionsCompromized()

        End Sub

        ''' <summary>
        ''' The Handles clause binds this handler to c_rbManagedGrid, whatever its name says. As
        ''' with input, it runs on both check and uncheck.
        ''' </summary>
        Private Sub c_rbAutoGrid_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbManagedGrid.CheckedChanged
            Call ReviewEnabling()
            Call OnFormatAssumptionsCompromized()
        End Sub


#End Region

    End Class

End Namespace
