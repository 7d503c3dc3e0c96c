' Builds the HTML for one Z-Wave configuration parameter on a settings page. It first calls
' CONFIGURATION_GET for the node and parameter number, then emits two table rows: one holding the
' parameter description, and one holding a Set button plus an input control. The input is a drop
' list built from options or a numeric range, or a text box, and it is preselected from ParmValue.
' A single control name ties the button and the input together.
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports HSPI_ZFLASH.Codeplug
Imports HSPI_ZFLASH.Constants
Imports HSZWLib
Imports System.Web

Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder


    Friend Function zwave_setting_item(ByRef zws As ZwaveSettingsDevice, ByRef zwi As ZwaveSettingItem, ByRef zd As clsZWaveDevice, ByVal PageName As String) As String
        Dim stb As New StringBuilder
        Dim ParmValue As Integer
        Dim DataSize As Byte
        Dim control_name As String

        ' ParmValue starts at zero. Whatever value is in it after this call preselects the drop
        ' list entry or fills the text box.
        zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, zwi.parameter_number, ParmValue, DataSize, zd.ZWData.CommandClass_Instance)

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        stb.Append(zwi.description)
        stb.Append("</td>")

        stb.Append("</tr>" & vbCrLf)

        ' For example, parameter 3, manufacturer 134, product 100, type 3 and 1 byte give
        ' "SETTING3-134-100-3-1-3". The parameter number appears both first and last.
        control_name = "SETTING" & zwi.parameter_number.ToString & "-" & zws.manufacturer_id.ToString & "-" & zws.product_id.ToString & "-" & zws.product_type.ToString & "-" & zwi.number_of_bytes.ToString & "-" & zwi.parameter_number.ToString

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        ' The button name is the control name with "SET_" in front, so both names carry the same
        ' encoded fields.
        stb.Append(FormButton("SET_" & control_name, "Set", PageName, True))
        stb.Append("</td>")

        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

        Select Case zwi.control_type
            Case control_type_value.droplist
                Dim dl As New clsJQuery.jqDropList(control_name, PageName, False)

                Select Case zwi.droplist_range_type
                    Case droplist_range_options.options
                        ' When options is Nothing, the drop list is built with no items.
                        If zwi.options IsNot Nothing Then
                            For Each lp In zwi.options
                                ' An entry is marked selected only when its Key equals ParmValue.
                                dl.AddItem(lp.Value, lp.Key, CBool(Util.IIf(ParmValue = lp.Key, True, False)))
                            Next
                        End If
                    Case droplist_range_options.range
                        ' The range includes both ends, so 0 To 2 adds "0", "1" and "2". If
                        ' range_start is greater than range_end, no items are added.
                        For range_value As Integer = zwi.range_start To zwi.range_end
                            dl.AddItem(range_value.ToString, range_value.ToString, CBool(Util.IIf(ParmValue = range_value, True, False)))
                        Next
                End Select

                stb.Append(zwi.control_label & ": " & dl.Build)

            Case control_type_value.checkbox

            Case control_type_value.textbox
                stb.Append(FormTextBox(zwi.control_label & ": ", control_name, ParmValue.ToString, zwi.textbox_size, PageName, False))

        End Select

        stb.Append("</td>")

        stb.Append("</tr>" & vbCrLf)

        zwave_setting_item = stb.ToString

    End Function

End Class
