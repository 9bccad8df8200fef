-- A small day of dialysis: machine DM01 on 15/01/2027, 07:00-14:00 in 30-minute slots, break 11:00-11:30,
-- booked 07:30-08:30 (booking 1), blocked 12:30-13:00.
INSERT INTO hospital_settings VALUES (1);
INSERT INTO salutation VALUES ('MR', 'Mr.', 'Y'), ('MRS', 'Mrs.', 'Y'), ('MS', 'Ms.', 'Y'), ('MST', 'Master', 'N');
INSERT INTO ref_hospital VALUES ('RH1', 'City General Hospital'), ('RH2', 'District Hospital');
INSERT INTO doctor VALUES ('D01', 'DR. ARUN NAIR'), ('D02', 'DR. LEENA PAUL');
INSERT INTO equipment_type VALUES ('HD', 'Hemodialysis');
INSERT INTO equipment VALUES ('DM01', 'DIALYSIS MACHINE 1', 'D', 'HD');
INSERT INTO machine_schedule VALUES ('DM01', '2027-01-15', '07:00', '14:00', '11:00', '11:30', 30);
INSERT INTO app_block VALUES ('DM01', '2027-01-15', '12:30', '13:00', 'N');
INSERT INTO patient_type VALUES ('GEN', 'General'), ('INS', 'Insurance');
INSERT INTO dial_session VALUES ('M', 'Morning'), ('A', 'Afternoon');
INSERT INTO patient VALUES
 ('0000000101', 'MR', 'JOHN MATHEW', 'M', '1970-03-12', '9876500101', 'john@example.com', '12 Park Road', 'Kochi', '', '', 'GEN', NULL, 'N'),
 ('0000000102', 'MRS', 'MARY THOMAS', 'F', '1985-07-05', '9876500102', '', '4 Lake View', 'Aluva', 'Ernakulam', '', 'INS', 'allergic to heparin', 'N'),
 ('0000000103', 'MR', 'ANIL KUMAR', 'M', '1962-11-30', '9876500103', '', '7 Hill Street', '', '', '', 'GEN', 'pending bills to be cleared', 'Y'),
 ('0000000104', 'MST', 'RAHUL JOSE', 'M', '2012-01-20', '9876500104', '', '9 River Lane', '', '', '', 'GEN', NULL, 'N'),
 ('0000000105', 'MS', 'SARA JOSEPH', 'F', '1990-05-15', '9876500105', '', '3 Church Road', '', '', '', 'INS', NULL, 'N'),
 ('0000000106', 'MR', 'JOSEPH VARGHESE', 'M', '1955-09-01', '9876500106', '', '21 Main Road', '', '', '', 'GEN', NULL, 'N'),
 ('0000000107', 'MRS', 'LATHA MENON', 'F', '1978-02-25', '9876500107', '', '15 Beach Road', '', '', '', 'GEN', NULL, 'N'),
 ('0000000108', 'MR', 'VINOD PILLAI', 'M', '1968-06-10', '9876500108', '', '2 Temple Road', '', '', '', 'GEN', NULL, 'N');
INSERT INTO dialysis_visit VALUES
 ('1001', '0000000101', '2027-01-15', 'D01', 'M', 'A', 'Y'),
 ('1002', '0000000102', '2027-01-15', 'D01', 'M', 'O', 'N'),
 ('1003', '0000000103', '2027-01-15', 'D02', 'M', 'O', 'N'),
 ('1004', '0000000104', '2027-01-15', 'D02', 'A', 'O', 'N'),
 ('1005', '0000000105', '2027-01-15', 'D01', 'A', 'O', 'Y'),
 ('1006', '0000000106', '2027-01-15', 'D02', 'A', 'O', 'N'),
 ('1007', '0000000107', '2027-01-15', 'D01', 'A', 'O', 'N'),
 ('1008', '0000000108', '2027-01-15', 'D01', 'A', 'D', 'N'),
 ('0901', '0000000102', '2027-01-08', 'D01', 'M', 'A', 'Y');
INSERT INTO dial_booking (pt_no, dv_slno, sa_code, eq_code, eq_type_code, rh_code, dbc_refdocode, dbc_ptname, dbc_ptadd1, dbc_ptadd2, dbd_ptdob,
  dbn_ptdayage, dbn_ptmonthage, dbn_ptyearage, dbc_ptsex, dbc_ptmobile, dbc_ptemail, dbc_remarks, dbc_confirm, dbc_confirmremarks,
  dbc_emergencymark, dbc_mark, dbc_bookcancel, dbd_bookdate, dbd_bookfrmtime, dbd_booktotime, usercode, multihospitalcode) VALUES
 ('0000000101', '1001', 'MR', 'DM01', 'HD', 'RH1', 'D02', 'JOHN MATHEW', '12 Park Road', 'Kochi', '1970-03-12', 3, 9, 56, 'M', '9876500101',
  'john@example.com', 'First session', 'Y', 'Confirmed At The Time Of Appointment', 'N', 'Y', 'N', '2027-01-15', '2027-01-15 07:30', '2027-01-15 08:30', 'ADMIN', 'H1'),
 ('0000000102', '0901', 'MRS', 'DM01', 'HD', '', '', 'MARY THOMAS', '4 Lake View', 'Aluva', '1985-07-05', 3, 6, 41, 'F', '9876500102',
  '', '', 'Y', 'Confirmed At The Time Of Appointment', 'N', 'Y', 'N', '2027-01-08', '2027-01-08 09:00', '2027-01-08 10:00', 'ADMIN', 'H1');
