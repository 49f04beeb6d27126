''' <summary>
''' Numbers input control kinds for settings, inputTextBox 0 through inputGoogleSignin 22; inserting
''' members mid-list renumbers every later one.
''' </summary>
Public Enum ActionSettingInputType
    inputTextBox
    inputSpinEditInt
    inputSpinEditDec
    inputDateEdit
    inputCheckBox
    inputCombo
    inputComboAssignTo
    inputFilePicker
    inputFolderPicker
    inputGrid
    inputTextEdit
    inputHtmlEdit
    inputSQLEdit
    inputJsonEdit
    inputLabel
    inputOffice365SignIn
    inputOAuth
    inputTreeView
    inputListView
    inputXeroSignIn
    inputButton
    inputHidden
    inputGoogleSignin
End Enum
