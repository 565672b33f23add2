-- The tcma schema that clsRegistrtaion and DLL_SQL.clsSQL read and write, with the general settings they read.
CREATE DATABASE IF NOT EXISTS tcma CHARACTER SET utf8mb4;
USE tcma;

CREATE TABLE IF NOT EXISTS general_setting (
  genSet_name VARCHAR(50) PRIMARY KEY,
  genSet_val VARCHAR(1000) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS location (
  location_id INT PRIMARY KEY,
  location_name VARCHAR(100) NOT NULL
);

CREATE TABLE IF NOT EXISTS room (
  room_id VARCHAR(20) PRIMARY KEY,
  room_name VARCHAR(100) NOT NULL,
  room_location_id INT NOT NULL
);

-- A practitioner is a staff member with a CMP code; staff_cmp_order is the practitioners' set order.
CREATE TABLE IF NOT EXISTS staff (
  staff_id VARCHAR(20) PRIMARY KEY,
  staff_name_tc VARCHAR(100) NOT NULL DEFAULT '',
  staff_name_sc VARCHAR(100) NOT NULL DEFAULT '',
  staff_name_en VARCHAR(100) NOT NULL DEFAULT '',
  staff_cmp_code VARCHAR(20) NOT NULL DEFAULT '',
  staff_cmp_order INT NOT NULL DEFAULT 0
);

-- A practitioner's schedule at a location, for the dates from start to end (or every date when
-- cmpSchedule_all = '1'); each weekday column holds the rest ranges, "HH:mm-HH:mm" joined by ";".
CREATE TABLE IF NOT EXISTS cmp_schedule (
  cmpSchedule_id INT AUTO_INCREMENT PRIMARY KEY,
  staff_id VARCHAR(20) NOT NULL,
  cmpSchedule_location_id INT NOT NULL,
  cmpSchedule_start_time DATE NULL,
  cmpSchedule_end_time DATE NULL,
  cmpSchedule_all CHAR(1) NOT NULL DEFAULT '0',
  cmpSchedule_sun VARCHAR(200) NOT NULL DEFAULT '',
  cmpSchedule_mon VARCHAR(200) NOT NULL DEFAULT '',
  cmpSchedule_tue VARCHAR(200) NOT NULL DEFAULT '',
  cmpSchedule_wed VARCHAR(200) NOT NULL DEFAULT '',
  cmpSchedule_thu VARCHAR(200) NOT NULL DEFAULT '',
  cmpSchedule_fri VARCHAR(200) NOT NULL DEFAULT '',
  cmpSchedule_sat VARCHAR(200) NOT NULL DEFAULT ''
);

-- The opening hours of a location on a weekday (0 = Sunday to 6 = Saturday); a duty flag 1 opens that shift.
CREATE TABLE IF NOT EXISTS schedule (
  schedule_location_id INT NOT NULL,
  schedule_weekday INT NOT NULL,
  schedule_am_duty INT NOT NULL DEFAULT 0,
  schedule_am_start_time TIME NOT NULL DEFAULT '00:00',
  schedule_am_end_time TIME NOT NULL DEFAULT '00:00',
  schedule_pm_duty INT NOT NULL DEFAULT 0,
  schedule_pm_start_time TIME NOT NULL DEFAULT '00:00',
  schedule_pm_end_time TIME NOT NULL DEFAULT '00:00',
  schedule_night_duty INT NOT NULL DEFAULT 0,
  schedule_night_start_time TIME NOT NULL DEFAULT '00:00',
  schedule_night_end_time TIME NOT NULL DEFAULT '00:00',
  schedule_period INT NOT NULL DEFAULT 15,
  PRIMARY KEY (schedule_location_id, schedule_weekday)
);

CREATE TABLE IF NOT EXISTS pay_group (
  payGrp_id INT PRIMARY KEY,
  payGrp_item_name_tc VARCHAR(100) NOT NULL DEFAULT '',
  payGrp_item_name_sc VARCHAR(100) NOT NULL DEFAULT '',
  payGrp_item_name_en VARCHAR(100) NOT NULL DEFAULT ''
);

-- Names and HKID: the calls with the False flag (dvReg, refreshTimeTable, refreshPrintTimeTable,
-- DecryptPatientInfo) decrypt them with DecryptCode, stored as DLL_Others.clsOther.AES_Decrypt
-- describes; room mode (the True flag, refreshRoomTable and the print tables by room) uses them as stored.
CREATE TABLE IF NOT EXISTS patient (
  pat_id VARCHAR(20) PRIMARY KEY,
  pat_chi_name VARCHAR(255) NOT NULL DEFAULT '',
  pat_eng_name VARCHAR(255) NOT NULL DEFAULT '',
  pat_hkid VARCHAR(255) NOT NULL DEFAULT '',
  pat_payGrp_id INT NULL
);

-- regStatus_id: 1 call, 2 wait, 3 pay, 4 dispense, 5 get medicine, 6 finish, 10 cancel;
-- reg_status 1 is active, 0 a no-show kept on record.
CREATE TABLE IF NOT EXISTS registration (
  reg_id VARCHAR(30) PRIMARY KEY,
  pat_id VARCHAR(20) NOT NULL,
  staff_id VARCHAR(20) NOT NULL,
  reg_cmp_name_tc VARCHAR(100) NOT NULL DEFAULT '',
  reg_cmp_name_sc VARCHAR(100) NOT NULL DEFAULT '',
  reg_cmp_name_en VARCHAR(100) NOT NULL DEFAULT '',
  reg_cmp_code VARCHAR(20) NOT NULL DEFAULT '',
  reg_staff_name_tc VARCHAR(100) NOT NULL DEFAULT '',
  reg_staff_name_sc VARCHAR(100) NOT NULL DEFAULT '',
  reg_staff_name_en VARCHAR(100) NOT NULL DEFAULT '',
  reg_update_staff VARCHAR(100) NOT NULL DEFAULT '',
  reg_start_time DATETIME NOT NULL,
  reg_end_time DATETIME NULL,
  regStatus_id INT NOT NULL DEFAULT 1,
  reg_status INT NOT NULL DEFAULT 1,
  reg_prepaid INT NOT NULL DEFAULT 0,
  reg_location_id VARCHAR(20) NOT NULL DEFAULT '',
  room_id VARCHAR(20) NOT NULL DEFAULT ''
);

-- Colours are hex RGB joined by ";": seven status colours (call, wait, pay, dispense, get medicine,
-- finish, cancel), then one colour a practitioner in the set order.
INSERT IGNORE INTO general_setting (genSet_name, genSet_val) VALUES
  ('sche_use_timetable', '1'),
  ('registration_status_color', 'FFFF80;80FFFF;FFC080;C0C0FF;80FF80;C0C0C0;FF8080'),
  ('registration_cmp_color', 'ADD8E6;F08080;FFB6C1;FAFAD2;D3D3D3;90EE90'),
  ('ttb_mode', '0'),
  ('reg_room_table_display', '0');
