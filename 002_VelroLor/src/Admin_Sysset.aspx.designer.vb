Partial Public Class Admin_Sysset

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''WebSet_0 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_0 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_3 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_4 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_5 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_6 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_6 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_7 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_7 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_9 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_9 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_10 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_10 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_43 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_43 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_44 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_44 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_52 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_52 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_37 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_37 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_53 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_53 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_45 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_45 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_47 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_47 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_46 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_46 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_48 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_48 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_56 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_56 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''WebSet_57 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_57 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''WebSet_11 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_11 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_12 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_12 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_13 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_13 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_14 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_14 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ComReg_0 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ComReg_0 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ComReg_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ComReg_1 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''UserReg_0 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserReg_0 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''UserReg_13 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserReg_13 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''UserReg_14 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserReg_14 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''UserReg_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserReg_1 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''UserReg_2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserReg_2 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''UserReg_3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserReg_3 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''UserReg_4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserReg_4 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''UserReg_5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserReg_5 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''UserReg_6 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserReg_6 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''UserReg_7 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserReg_7 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''UserReg_8 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserReg_8 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''UserReg_9 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserReg_9 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''UserReg_10 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserReg_10 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''UserReg_12 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserReg_12 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''UserSet_0 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSet_0 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UserSet_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSet_1 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UserSet_2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSet_2 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UserSet_3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSet_3 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UserSet_4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSet_4 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UserSet_5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSet_5 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UserSet_6 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSet_6 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UserSet_7 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSet_7 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UserSet_8 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSet_8 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UserSet_9 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSet_9 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UserSet_10 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSet_10 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UserSet_11 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSet_11 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UserSet_12 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSet_12 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UserSet_13 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSet_13 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UserSet_14 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSet_14 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UserSet_15 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSet_15 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''UserSet_16 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSet_16 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''smsid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents smsid As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''smspass control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents smspass As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''UserSet_17 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSet_17 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''AuthEmailHtml control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AuthEmailHtml As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''AuthMobileMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AuthMobileMessage As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_0 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_0 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_8 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_8 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_3 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_4 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_5 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_6 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_6 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_7 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_7 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_9 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_9 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_10 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_10 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_14 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_14 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_15 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_15 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_16 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_16 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_11 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_11 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_12 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_12 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_13 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_13 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_17 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_17 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''VirSet_18 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VirSet_18 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_55 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_55 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_19 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_19 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_20 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_20 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_21 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_21 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_22 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_22 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_23 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_23 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_27 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_27 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_28 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_28 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_29 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_29 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_30 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_30 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_31 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_31 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_32 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_32 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_41 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_41 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_42 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_42 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_39 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_39 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_40 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_40 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_33 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_33 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_34 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_34 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_35 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_35 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_36 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_36 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_38 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_38 As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''WebSet_49 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_49 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_50 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_50 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_54 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_54 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_51 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_51 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_16 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_16 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_15 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_15 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_17 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_17 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_18 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_18 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_24 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_24 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_25 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_25 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WebSet_26 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WebSet_26 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Button1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button
End Class
