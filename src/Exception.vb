Imports System.Xml.Serialization

Partial Public Class Cloud

    Partial Public Class [Exception]

        Public Property Code As ExceptionCode
        Public Property Message As String
        Public Property InnerException As Cloud.Exception

        Public Enum ExceptionCode

            <XmlEnum("0")>
            NotSet = 0

            <XmlEnum("1001")>
            Unknown_request_type = 1001

            ''' <summary>
            ''' Will be sent when Scheme/Phone/Integrator/AccountGUID is empty
            ''' Displays translated error message "Error reading data. Missing ID"
            ''' The message displayed resides inside the translation package for language.
            ''' </summary>
            ''' <remarks></remarks>
            <XmlEnum("2011")>
            Empty_scheme_guid = 2011


            <XmlEnum("2015")>
            param_salt_is_empty_for_profile = 2015

            ''' <summary>
            ''' Displays translated error message "Not all required data are provided."
            ''' The message displayed resides inside the translation package for language.
            ''' </summary>
            ''' <remarks></remarks>
            <XmlEnum("2021")>
            Empty_machine_ID = 2021

            ''' <summary>
            ''' Displays translated error message "A profile/scheme can not be loaded."
            ''' The message displayed resides inside the translation package for language.
            ''' To be used when there is no Brand id provided
            ''' </summary>
            ''' <remarks></remarks>
            <XmlEnum("2031")>
            BID_is_null = 2031

            <XmlEnum("2041")>
            PID_is_null = 2041

            <XmlEnum("2051")>
            LCID_is_null = 2051

            <XmlEnum("2061")>
            License_key_is_null = 2061

            <XmlEnum("2071")>
            Customer_number_is_null = 2071

            ''' <summary>
            ''' Will be sent if the profiles have not yet been reloaded
            ''' Displays translated error message "The activation is not possible because there is an internal error. Possible reason: profiles not reloaded. Please reload profiles."
            ''' The message displayed resides inside the translation package for language.
            ''' </summary>
            ''' <remarks></remarks>
            <XmlEnum("3009")>
            Scheme_not_found_in_profiles_list__reload_profiles = 3009

            ''' <summary>
            ''' Will be sent if the scheme is not found inside the connection database.
            ''' Displays translated error message "The activation is not possible because there is an internal error. Scheme not found in DB."
            ''' The message displayed resides inside the translation package for language.
            ''' </summary>
            ''' <remarks></remarks>
            <XmlEnum("3011")>
            Scheme_not_found_in_db = 3011

            ''' <summary>
            ''' Sent when scheme has active = 0
            ''' </summary>
            ''' <remarks></remarks>
            <XmlEnum("3013")>
            Scheme_not_active = 3013

            ''' <summary>
            ''' Sent when scheme has valid_until = expireddate < today
            ''' </summary>
            ''' <remarks></remarks>
            <XmlEnum("3015")>
            Scheme_no_more_active = 3015

            ''' <summary>
            ''' Will be sent when Brand ID from phone request and brand id from db are not the same.
            ''' Displays translated error message "An error occured on the server. Could not save licensing at logWrite."
            ''' The message displayed resides inside the translation package for language.
            ''' </summary>
            ''' <remarks></remarks>
            <XmlEnum("3031")>
            Brand_id_does_not_match = 3031

            ''' <summary>
            ''' Will be sent when the license key is not found inside the database.
            ''' Displays translated error message "Invalid license key. Please re-enter the license key."
            ''' The message displayed resides inside the translation package for language.
            ''' This data should be transmitted by the webservice to the phone.
            ''' </summary>
            ''' <remarks></remarks>
            <XmlEnum("3051")>
            License_not_found = 3051

            <XmlEnum("3053")>
            license_deleted = 3053

            <XmlEnum("3055")>
            license_not_active = 3055

            <XmlEnum("3057")>
            license_exipred = 3057

            ''' <summary>
            ''' Will be sent when the customer number from phone request does not match the customer number found by the license key in database
            ''' Displays translated error message "An error occured on the server. Could not save licensing at logWrite."
            ''' The message displayed resides inside the translation package for language.
            ''' </summary>
            ''' <remarks></remarks>
            <XmlEnum("3071")>
            Customer_number_does_not_match = 3071

            ''' <summary>
            ''' Will be sent if the number of registered phones is >= to the number allowed for that specific license
            ''' Displays translated error message "No more available licenses are due."
            ''' The message displayed resides inside the translation package for language.
            ''' </summary>
            ''' <remarks></remarks>
            <XmlEnum("3081")>
            Max_number_of_licenses_reached = 3081

            ''' <summary>
            ''' Sent if the license was successfully unregistered before, but a new unregistration is being performed.
            ''' Displays translated error message "An error occured on the server. Could not save licensing at logWrite."
            ''' The message displayed resides inside the translation package for language.
            ''' This error should not be sent as on UnregisterPhone the registration is being repaired to FINE HERE if it is not present.
            ''' </summary>
            ''' <remarks></remarks>
            <XmlEnum("3091")>
            Phone_has_not_been_yet_registered = 3091

            <XmlEnum("6021")>
            Could_not_save_registration_in_db = 6021

            <XmlEnum("6023")>
            Could_not_save_unregistration_in_db = 6023

            <XmlEnum("9999")>
            External_exception = 9999

        End Enum


    End Class



End Class
