''' <summary>
''' The intake the web service hands to XAPI.CreatePatient. A section left Nothing is skipped.
''' </summary>
Public Class SubmitDataDTO
    ''' <summary>
    ''' Program.vb fills these classes with XmlSerializer, which leaves a property Nothing when its
    ''' element is missing from the XML. Omitting an element is therefore how an intake leaves a
    ''' section out.
    ''' </summary>
    Public Property Demographics As Demographics
    Public Property Accident As Accident
    Public Property Medications As Medications
    Public Property MedicalHistory As MedicalHistory
    ''' <summary>
    ''' Complaints is the only section held as a list, one Complaint per entry. SetValuesEmpty
    ''' called on this DTO does not reach into the list or its items.
    ''' </summary>
    Public Property Complaints As List(Of Complaint)
    Public Property Insurance As Insurance
    Public Property Oswestry As Oswestry
    Public Property NeckDisability As NeckDisability
    Public Property PainDisability As PainDisability
    ''' <summary>
    ''' The body image travels inline as Base64 text. It is the only String property at this level,
    ''' so SetValuesEmpty(Me) would affect nothing else.
    ''' </summary>
    Public Property BodyImageBase64String As String
    Public Property FunctionalLimitations As FunctionalLimitations
    Public Property CustomQuestions As CustomQuestions

    ''' <summary>
    ''' Sets each String property of Section that is Nothing to String.Empty, so that the callers
    ''' can Trim and measure every field.
    ''' </summary>
    Public Sub SetValuesEmpty(ByVal Section As Object)
        ' Nothing is accepted and ignored, so callers can pass a section that may be absent
        ' without checking it first.
        If Section Is Nothing Then Exit Sub
        ' Reflection on the runtime type lets any section class below be passed. Only that
        ' object's own properties are visited, so passing the SubmitDataDTO does not fill the
        ' sections inside it.
        For Each oProperty As Reflection.PropertyInfo In Section.GetType.GetProperties
            ' Only properties declared exactly as String are filled. List(Of String) fields such
            ' as MedicationIDs or CurrentConditions, and the Integer pdq_score, are left as they
            ' are. Read-only properties are skipped because SetValue on them would throw.
            If oProperty.PropertyType Is GetType(String) AndAlso oProperty.CanWrite Then
                ' Existing values, whitespace included, are kept. For example, with FirstName
                ' Nothing and LastName " Smith", only FirstName becomes String.Empty.
                If oProperty.GetValue(Section, Nothing) Is Nothing Then oProperty.SetValue(Section, String.Empty, Nothing)
            End If
        Next
    End Sub
End Class

''' <summary>
''' Every field, DateOfBirth and Zip included, is a String, so any date or number parsing is left to
''' the code that stores it.
''' </summary>
Public Class Demographics
    Public Property Gender As String
    Public Property DateOfBirth As String
    Public Property HomePhone As String
    Public Property MobilePhone As String
    Public Property MobileProvider As String
    Public Property FirstName As String
    Public Property LastName As String
    Public Property MiddleName As String
    Public Property Address1 As String
    Public Property Address2 As String
    Public Property City As String
    Public Property State As String
    Public Property Zip As String
    Public Property Email As String
End Class

''' <summary>
''' This is PatientWebService.Accident, not the Accident class that writes the case row.
''' AccidentDate is text; CreateAccident stores it only when IsDate accepts it and writes null
''' otherwise.
''' </summary>
Public Class Accident
    Public Property AccidentDate As String
    Public Property AccidentType As String
    Public Property AutoAccident As String
    Public Property AccidentDescription As String
End Class

Public Class Medications
    ''' <summary>
    ''' Ten fixed medication slots plus an ID list. SetValuesEmpty fills the slots but leaves
    ''' MedicationIDs Nothing when it is absent.
    ''' </summary>
    Public Property Medication1 As String
    Public Property Medication2 As String
    Public Property Medication3 As String
    Public Property Medication4 As String
    Public Property Medication5 As String
    Public Property Medication6 As String
    Public Property Medication7 As String
    Public Property Medication8 As String
    Public Property Medication9 As String
    Public Property Medication10 As String
    Public Property MedicationIDs As List(Of String)
End Class

Public Class MedicalHistory
    ''' <summary>
    ''' The three condition lists are never touched by SetValuesEmpty, so code reading them must
    ''' still handle Nothing.
    ''' </summary>
    Public Property CurrentConditions As List(Of String)
    Public Property PastConditions As List(Of String)
    Public Property FamilyHistory As List(Of String)
    Public Property Cigarettes As String
    ''' <summary>
    ''' Each answer has a companion ...Trans String beside it, and nothing here keeps the two in
    ''' step. XmlSerializer matches element names exactly, so the XML must spell ExcerciseTrans as
    ''' it stands.
    ''' </summary>
    Public Property CigarettesTrans As String
    Public Property PacksPerDay As String
    Public Property PacksPerDayTrans As String
    Public Property Alcohol As String
    Public Property DrinksPerWeek As String
    Public Property DrinksPerWeekTrans As String
    Public Property CoffeeCaffeine As String
    Public Property DrinksPerDay As String
    Public Property DrinksPerDayTrans As String
    Public Property Exercise As String
    Public Property ExcerciseTrans As String
    Public Property HoursPerWeek As String
    Public Property HoursPerWeekTrans As String
End Class

Public Class Complaint
    ''' <summary>
    ''' All six list properties can hold any number of entries each. Pallative must be spelled that
    ''' way in incoming XML for it to be filled.
    ''' </summary>
    Public Property Id As String
    Public Property StartedOn As String
    Public Property Location As String
    Public Property SeverityText As String
    Public Property IntensityText As String
    Public Property FrequencyTrans As String
    Public Property Provocative As List(Of String)
    Public Property Pallative As List(Of String)
    Public Property Radiating As List(Of String)
    Public Property Quality As List(Of String)
    Public Property Timing As List(Of String)
    Public Property SideEffects As List(Of String)
End Class

Public Class Insurance
    Public Property InsuranceName As String
    Public Property PolicyNumber As String
    ''' <summary>
    ''' Card images arrive as Base64 text in the same message as the insurance name and policy
    ''' number.
    ''' </summary>
    Public Property FrontImageBase64String As String
    Public Property BackImageBase64String As String
End Class

Public Class Oswestry
    ''' <summary>
    ''' Ten questions, each with a _text and a _stmt String. The property names, lower case and
    ''' underscores included, are the exact element names XmlSerializer expects.
    ''' </summary>
    Public Property oswestry_1_text As String
    Public Property oswestry_2_text As String
    Public Property oswestry_3_text As String
    Public Property oswestry_4_text As String
    Public Property oswestry_5_text As String
    Public Property oswestry_6_text As String
    Public Property oswestry_7_text As String
    Public Property oswestry_8_text As String
    Public Property oswestry_9_text As String
    Public Property oswestry_10_text As String
    Public Property oswestry_1_stmt As String
    Public Property oswestry_2_stmt As String
    Public Property oswestry_3_stmt As String
    Public Property oswestry_4_stmt As String
    Public Property oswestry_5_stmt As String
    Public Property oswestry_6_stmt As String
    Public Property oswestry_7_stmt As String
    Public Property oswestry_8_stmt As String
    Public Property oswestry_9_stmt As String
    Public Property oswestry_10_stmt As String
End Class

Public Class NeckDisability
    ''' <summary>
    ''' Uses the same ten-question _text/_stmt layout as Oswestry, under its own neck_ names.
    ''' </summary>
    Public Property neck_1_text As String
    Public Property neck_2_text As String
    Public Property neck_3_text As String
    Public Property neck_4_text As String
    Public Property neck_5_text As String
    Public Property neck_6_text As String
    Public Property neck_7_text As String
    Public Property neck_8_text As String
    Public Property neck_9_text As String
    Public Property neck_10_text As String
    Public Property neck_1_stmt As String
    Public Property neck_2_stmt As String
    Public Property neck_3_stmt As String
    Public Property neck_4_stmt As String
    Public Property neck_5_stmt As String
    Public Property neck_6_stmt As String
    Public Property neck_7_stmt As String
    Public Property neck_8_stmt As String
    Public Property neck_9_stmt As String
    Public Property neck_10_stmt As String
End Class

Public Class PainDisability
    ''' <summary>
    ''' The fifteen per-question scores arrive as Strings, so SetValuesEmpty turns absent ones into
    ''' String.Empty.
    ''' </summary>
    Public Property pdq_1_score As String
    Public Property pdq_2_score As String
    Public Property pdq_3_score As String
    Public Property pdq_4_score As String
    Public Property pdq_5_score As String
    Public Property pdq_6_score As String
    Public Property pdq_7_score As String
    Public Property pdq_8_score As String
    Public Property pdq_9_score As String
    Public Property pdq_10_score As String
    Public Property pdq_11_score As String
    Public Property pdq_12_score As String
    Public Property pdq_13_score As String
    Public Property pdq_14_score As String
    Public Property pdq_15_score As String
    ''' <summary>
    ''' pdq_score is the only field here that is not a String. It is an Integer, so it reads 0
    ''' rather than Nothing when absent, SetValuesEmpty ignores it, and deserialization fails if its
    ''' element holds non-numeric text.
    ''' </summary>
    Public Property pdq_score As Integer
End Class

Public Class FunctionalLimitations
    ''' <summary>
    ''' The only member is an ID list, so SetValuesEmpty has nothing to fill in this section.
    ''' </summary>
    Public Property FunctionalIDs As List(Of String)
End Class

Public Class CustomQuestions
    ''' <summary>
    ''' Fifteen numbered question slots, each made of a QText, a QAnswer and a QAnswerList.
    ''' SetValuesEmpty fills the QText and QAnswer Strings but leaves the lists Nothing.
    ''' </summary>
    Public Property QText1 As String
    Public Property QText2 As String
    Public Property QText3 As String
    Public Property QText4 As String
    Public Property QText5 As String
    Public Property QText6 As String
    Public Property QText7 As String
    Public Property QText8 As String
    Public Property QText9 As String
    Public Property QText10 As String
    Public Property QText11 As String
    Public Property QText12 As String
    Public Property QText13 As String
    Public Property QText14 As String
    Public Property QText15 As String
    Public Property QAnswer1 As String
    Public Property QAnswer2 As String
    Public Property QAnswer3 As String
    Public Property QAnswer4 As String
    Public Property QAnswer5 As String
    Public Property QAnswer6 As String
    Public Property QAnswer7 As String
    Public Property QAnswer8 As String
    Public Property QAnswer9 As String
    Public Property QAnswer10 As String
    Public Property QAnswer11 As String
    Public Property QAnswer12 As String
    Public Property QAnswer13 As String
    Public Property QAnswer14 As String
    Public Property QAnswer15 As String
    ''' <summary>
    ''' The lists pair with the QText of the same number by their names alone; no member here ties
    ''' them together.
    ''' </summary>
    Public Property QAnswerList1 As List(Of String)
    Public Property QAnswerList2 As List(Of String)
    Public Property QAnswerList3 As List(Of String)
    Public Property QAnswerList4 As List(Of String)
    Public Property QAnswerList5 As List(Of String)
    Public Property QAnswerList6 As List(Of String)
    Public Property QAnswerList7 As List(Of String)
    Public Property QAnswerList8 As List(Of String)
    Public Property QAnswerList9 As List(Of String)
    Public Property QAnswerList10 As List(Of String)
    Public Property QAnswerList11 As List(Of String)
    Public Property QAnswerList12 As List(Of String)
    Public Property QAnswerList13 As List(Of String)
    Public Property QAnswerList14 As List(Of String)
    Public Property QAnswerList15 As List(Of String)
End Class
