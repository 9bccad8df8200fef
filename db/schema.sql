-- The tables that the booking screen reads and writes (PostgreSQL). Loading it empties the database.
DROP SCHEMA IF EXISTS public CASCADE;
CREATE SCHEMA public;

CREATE TABLE hospital_settings (appointment_mode integer NOT NULL);

CREATE TABLE salutation (
    sa_code varchar(10) PRIMARY KEY,
    sa_alias varchar(20) NOT NULL,
    active char(1) NOT NULL DEFAULT 'Y'
);

CREATE TABLE ref_hospital (rh_code varchar(10) PRIMARY KEY, rhc_desc varchar(80) NOT NULL);

CREATE TABLE doctor (do_code varchar(10) PRIMARY KEY, doc_name varchar(80) NOT NULL);

CREATE TABLE equipment_type (eq_type_code varchar(10) PRIMARY KEY, eq_type varchar(40) NOT NULL);

CREATE TABLE equipment (
    eq_code varchar(10) PRIMARY KEY,
    eq_name varchar(60) NOT NULL,
    eq_category char(1) NOT NULL, -- D: dialysis
    eq_type_code varchar(10) NOT NULL REFERENCES equipment_type
);

CREATE TABLE machine_schedule (
    eq_code varchar(10) NOT NULL REFERENCES equipment,
    sch_date date NOT NULL,
    from_time time NOT NULL,
    to_time time NOT NULL,
    break_start time,
    break_end time,
    slot_duration integer NOT NULL -- minutes
);

CREATE TABLE app_block (
    eq_code varchar(10) NOT NULL REFERENCES equipment,
    block_date date NOT NULL,
    block_from time NOT NULL,
    block_to time NOT NULL,
    block_cancel char(1) NOT NULL DEFAULT 'N'
);

CREATE TABLE patient_type (ptcode varchar(10) PRIMARY KEY, ptc_desc varchar(40) NOT NULL);

CREATE TABLE patient (
    pt_no varchar(10) PRIMARY KEY,
    sa_code varchar(10) REFERENCES salutation,
    ptc_ptname varchar(40) NOT NULL,
    ptc_sex char(1),
    ptd_dob date,
    ptc_mobile varchar(25),
    ptc_email varchar(70),
    ptc_add1 varchar(80),
    ptc_add2 varchar(80),
    ptc_add3 varchar(80),
    ptc_add4 varchar(80),
    ptcode varchar(10) REFERENCES patient_type,
    ptc_message varchar(200),
    ptc_msgblock char(1) NOT NULL DEFAULT 'N' -- Y: the message blocks booking
);

CREATE TABLE dial_session (dsc_code varchar(10) PRIMARY KEY, dsc_desc varchar(40) NOT NULL);

CREATE TABLE dialysis_visit (
    dv_slno varchar(10) PRIMARY KEY,
    pt_no varchar(10) NOT NULL REFERENCES patient,
    dv_date date NOT NULL,
    do_code varchar(10) REFERENCES doctor,
    dsc_code varchar(10) REFERENCES dial_session,
    dvc_status char(1) NOT NULL, -- A: arrived, D: deleted
    dvc_confirm char(1) NOT NULL DEFAULT 'N'
);

CREATE TABLE dial_booking (
    dbn_slno serial PRIMARY KEY,
    pt_no varchar(10) REFERENCES patient,
    dv_slno varchar(10),
    sa_code varchar(10),
    eq_code varchar(10) NOT NULL REFERENCES equipment,
    eq_type_code varchar(10),
    rh_code varchar(10),
    dbc_refdocode varchar(10),
    dbc_ptname varchar(40),
    dbc_ptadd1 varchar(80),
    dbc_ptadd2 varchar(80),
    dbd_ptdob date,
    dbn_ptdayage integer,
    dbn_ptmonthage integer,
    dbn_ptyearage integer,
    dbc_ptsex char(1),
    dbc_ptmobile varchar(25),
    dbc_ptemail varchar(70),
    dbc_remarks varchar(80),
    dbc_confirm char(1),
    dbc_confirmremarks varchar(80),
    dbc_emergencymark char(1),
    dbc_mark char(1),
    dbc_bookcancel char(1) NOT NULL DEFAULT 'N',
    dbd_bookdate date NOT NULL,
    dbd_bookfrmtime timestamp NOT NULL,
    dbd_booktotime timestamp NOT NULL,
    usercode varchar(20),
    multihospitalcode varchar(20)
);
