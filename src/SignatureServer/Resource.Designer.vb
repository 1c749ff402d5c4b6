' String resource of the program (Resource.resx): INI section and key names, package entry names
' and the message texts of FormDocument.
Namespace My.Resources
    Friend Module Resource

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Resource", GetType(Resource).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property appconfig_section() As String
            Get
                Return ResourceManager.GetString("appconfig_section", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property caption_data_save() As String
            Get
                Return ResourceManager.GetString("caption_data_save", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property caption_operation_success() As String
            Get
                Return ResourceManager.GetString("caption_operation_success", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property caption_send_error() As String
            Get
                Return ResourceManager.GetString("caption_send_error", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property client_section() As String
            Get
                Return ResourceManager.GetString("client_section", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property computer_section() As String
            Get
                Return ResourceManager.GetString("computer_section", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property dataInfo_txt() As String
            Get
                Return ResourceManager.GetString("dataInfo_txt", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property document_xml() As String
            Get
                Return ResourceManager.GetString("document_xml", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property general_address1() As String
            Get
                Return ResourceManager.GetString("general_address1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property general_contract() As String
            Get
                Return ResourceManager.GetString("general_contract", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property general_json_bet() As String
            Get
                Return ResourceManager.GetString("general_json_bet", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property general_json_pageCount() As String
            Get
                Return ResourceManager.GetString("general_json_pageCount", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property general_json_prefix() As String
            Get
                Return ResourceManager.GetString("general_json_prefix", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property general_json_sufix() As String
            Get
                Return ResourceManager.GetString("general_json_sufix", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property general_json_ver() As String
            Get
                Return ResourceManager.GetString("general_json_ver", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property general_key_signature_format() As String
            Get
                Return ResourceManager.GetString("general_key_signature_format", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property general_name1() As String
            Get
                Return ResourceManager.GetString("general_name1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property general_page_count() As String
            Get
                Return ResourceManager.GetString("general_page_count", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property general_section() As String
            Get
                Return ResourceManager.GetString("general_section", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property general_signature_json() As String
            Get
                Return ResourceManager.GetString("general_signature_json", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property general_type_and_op() As String
            Get
                Return ResourceManager.GetString("general_type_and_op", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property general_wb_description_caption() As String
            Get
                Return ResourceManager.GetString("general_wb_description_caption", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property general_wb_iban() As String
            Get
                Return ResourceManager.GetString("general_wb_iban", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property globalhost() As String
            Get
                Return ResourceManager.GetString("globalhost", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property globalport() As String
            Get
                Return ResourceManager.GetString("globalport", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property globalsubject() As String
            Get
                Return ResourceManager.GetString("globalsubject", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property legend_of_signing() As String
            Get
                Return ResourceManager.GetString("legend_of_signing", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property location_of_signing() As String
            Get
                Return ResourceManager.GetString("location_of_signing", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property mail_IPv6() As String
            Get
                Return ResourceManager.GetString("mail_IPv6", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property mail_from() As String
            Get
                Return ResourceManager.GetString("mail_from", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property mail_host() As String
            Get
                Return ResourceManager.GetString("mail_host", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property mail_reciever() As String
            Get
                Return ResourceManager.GetString("mail_reciever", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property mail_section() As String
            Get
                Return ResourceManager.GetString("mail_section", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property mail_sended() As String
            Get
                Return ResourceManager.GetString("mail_sended", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property message_again_cancel_process() As String
            Get
                Return ResourceManager.GetString("message_again_cancel_process", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property message_again_save() As String
            Get
                Return ResourceManager.GetString("message_again_save", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property message_can_not_port() As String
            Get
                Return ResourceManager.GetString("message_can_not_port", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property message_send_error() As String
            Get
                Return ResourceManager.GetString("message_send_error", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property message_success() As String
            Get
                Return ResourceManager.GetString("message_success", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property nameSignProtocoll() As String
            Get
                Return ResourceManager.GetString("nameSignProtocoll", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property pdfdocument_pdf() As String
            Get
                Return ResourceManager.GetString("pdfdocument_pdf", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property pw_zip() As String
            Get
                Return ResourceManager.GetString("pw_zip", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property reason_for_signing() As String
            Get
                Return ResourceManager.GetString("reason_for_signing", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property resource_file() As String
            Get
                Return ResourceManager.GetString("resource_file", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property section_text_box() As String
            Get
                Return ResourceManager.GetString("section_text_box", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property signature_subject() As String
            Get
                Return ResourceManager.GetString("signature_subject", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property subject_section() As String
            Get
                Return ResourceManager.GetString("subject_section", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property system_info_sender() As String
            Get
                Return ResourceManager.GetString("system_info_sender", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property zertifikat_pfx() As String
            Get
                Return ResourceManager.GetString("zertifikat_pfx", resourceCulture)
            End Get
        End Property

    End Module
End Namespace
