''' <summary>
''' Kinds of form controls that FormsControl tells apart.
''' </summary>
Public Enum ControlTypes
    None
    TextBox
    FileUpload
    ListaAcesso
    HTMLControl
    DropDownList
    RadioButtonList
    CheckBoxList
    Label
End Enum

''' <summary>
''' Kinds of data source a form control's TYPE attribute names.
''' </summary>
Public Enum DataSourceTypes
    NONE
    XML
    PROCEDURE
    FORM
    SOAPSERVICE
    RESTSERVICE
End Enum
