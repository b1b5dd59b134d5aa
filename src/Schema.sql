-- The tables and columns that XAPI reads and writes, in their plainest form.
-- dbo.offsetdate(hours), the database's own function, is not created here: the server supplies it.
-- medications, image_areas, image_areas_options and system_settings hold the clinic's data and
-- are left empty.

create table patient (
    patient_id int not null, title varchar(10), first_name varchar(50), last_name varchar(50),
    middle_initial varchar(50), address_1 varchar(100), address_2 varchar(100), city varchar(50),
    state varchar(20), zip varchar(20), phone_1 varchar(14), phone_2 varchar(14),
    mobile_phone_1 varchar(14), date_of_birth datetime, ssn varchar(20), marital_status varchar(20),
    sex varchar(10), email_address varchar(100), row_version int, sms_provider_id int, create_dt datetime
)

create table cases (
    patient_id int not null, case_id int not null, case_type_id int, row_version int, provider_id int,
    office_id int, create_dt datetime, case_description varchar(100), accident_dt datetime,
    accident_type varchar(50), auto_accident varchar(10), accident_description varchar(2000),
    popup_contra_indications varchar(1), contraindications varchar(2000)
)

create table visits (
    patient_id int not null, case_id int not null, visit_id int not null, visit_date datetime,
    visit_type_id int, row_version int, create_dt datetime
)

create table medications (medications_id int not null, medication varchar(100))

create table patient_medications (
    patient_id int not null, medications_id int not null, medication varchar(100), status varchar(20),
    create_dt datetime
)

create table medicalhistory (
    case_id int not null, create_dt datetime, row_version int, smoker varchar(50), smoker_packs varchar(50),
    drinker varchar(50), drinker_drinks varchar(50), caffeine varchar(50), caffeine_cups varchar(50),
    exercise varchar(50), exercise_hours varchar(50)
)

create table medical_history_custom (case_id int not null, med_cond_id int not null, med_history_type int not null, value varchar(1))

create table daily_living (
    visit_id int not null,
    oswestry_1_stmt varchar(255), oswestry_1_score int,
    oswestry_2_stmt varchar(255), oswestry_2_score int,
    oswestry_3_stmt varchar(255), oswestry_3_score int,
    oswestry_4_stmt varchar(255), oswestry_4_score int,
    oswestry_5_stmt varchar(255), oswestry_5_score int,
    oswestry_6_stmt varchar(255), oswestry_6_score int,
    oswestry_7_stmt varchar(255), oswestry_7_score int,
    oswestry_8_stmt varchar(255), oswestry_8_score int,
    oswestry_9_stmt varchar(255), oswestry_9_score int,
    oswestry_10_stmt varchar(255), oswestry_10_score int,
    neck_1_stmt varchar(255), neck_1_score int,
    neck_2_stmt varchar(255), neck_2_score int,
    neck_3_stmt varchar(255), neck_3_score int,
    neck_4_stmt varchar(255), neck_4_score int,
    neck_5_stmt varchar(255), neck_5_score int,
    neck_6_stmt varchar(255), neck_6_score int,
    neck_7_stmt varchar(255), neck_7_score int,
    neck_8_stmt varchar(255), neck_8_score int,
    neck_9_stmt varchar(255), neck_9_score int,
    neck_10_stmt varchar(255), neck_10_score int
)

create table daily_living_1_to_10 (
    visit_id int not null,
    pdq_1_score int,
    pdq_2_score int,
    pdq_3_score int,
    pdq_4_score int,
    pdq_5_score int,
    pdq_6_score int,
    pdq_7_score int,
    pdq_8_score int,
    pdq_9_score int,
    pdq_10_score int,
    pdq_11_score int,
    pdq_12_score int,
    pdq_13_score int,
    pdq_14_score int,
    pdq_15_score int,
    pdq_score int
)

create table visit_screens (visit_id int not null, wf_item_id int not null, create_dt datetime)

create table system_settings (scan_path varchar(255))

create table patient_images (
    patient_id int not null, image_id int not null, image_type_id int, image_path varchar(500), image_dt datetime,
    row_version int, sequence_no int, description varchar(100), display_on_summary varchar(1)
)

create table image_areas (image_areas_id int not null, default_location varchar(10))

create table image_areas_options (option_id int not null, image_areas_id int not null, option_type varchar(50))

create table patient_complaints (
    patient_id int not null, case_id int not null, visit_id int, image_areas_id int, complaint_id int not null,
    sequence_no int, onset datetime, location varchar(100), severity varchar(50), pain_level varchar(50),
    frequency varchar(50), body_side varchar(20), pain_type varchar(20), row_version int, create_dt datetime
)

create table patient_complaints_detail (
    complaint_id int not null, option_id int not null, option_type_id int, row_version int, create_dt datetime
)

create table phys_exam_function_limits (visit_id int not null, functional_item_id int not null, row_version int, create_dt datetime)

create table patient_custom_questions (
    patient_custom_question_id int not null, patient_id int not null, question_txt varchar(500),
    answer_txt varchar(2000), create_dt datetime
)

create table audit (
    audit_type int, patient_id int, case_id int, visit_id int, description varchar(255), detail varchar(255),
    table_name varchar(50), key_column varchar(50), action varchar(1), create_dt datetime
)
