-- Example data for example/Example.vb: location 1 open every day 09:00-13:00 and 14:00-18:00 in
-- 30-minute slots, three practitioners (Dr Lee resting 16:00-18:00), two rooms, four patients whose
-- names are stored as room mode reads them (plain text), and registrations for today.
USE tcma;
DELETE FROM registration; DELETE FROM patient; DELETE FROM pay_group; DELETE FROM cmp_schedule;
DELETE FROM schedule; DELETE FROM staff; DELETE FROM room; DELETE FROM location; DELETE FROM general_setting;
INSERT INTO general_setting VALUES ('sche_use_timetable', '1'),
  ('registration_status_color', 'FFFF80;80FFFF;FFC080;C0C0FF;80FF80;C0C0C0;FF8080'),
  ('registration_cmp_color', 'ADD8E6;F08080;FFB6C1'), ('ttb_mode', '0'), ('reg_room_table_display', '0');
INSERT INTO location VALUES (1, 'Central');
INSERT INTO room VALUES ('R1', 'Room 1', 1), ('R2', 'Room 2', 1);
INSERT INTO staff VALUES ('S1', '陳醫師', '陈医师', 'Dr Chan', 'C001', 1), ('S2', '李醫師', '李医师', 'Dr Lee', 'C002', 2),
  ('S3', '黃醫師', '黄医师', 'Dr Wong', 'C003', 3);
INSERT INTO schedule (schedule_location_id, schedule_weekday, schedule_am_duty, schedule_am_start_time, schedule_am_end_time,
  schedule_pm_duty, schedule_pm_start_time, schedule_pm_end_time, schedule_period)
  SELECT 1, w.d, 1, '09:00', '13:00', 1, '14:00', '18:00', 30
  FROM (SELECT 0 AS d UNION SELECT 1 UNION SELECT 2 UNION SELECT 3 UNION SELECT 4 UNION SELECT 5 UNION SELECT 6) w;
INSERT INTO cmp_schedule (staff_id, cmpSchedule_location_id, cmpSchedule_all, cmpSchedule_sun, cmpSchedule_mon, cmpSchedule_tue,
  cmpSchedule_wed, cmpSchedule_thu, cmpSchedule_fri, cmpSchedule_sat) VALUES
  ('S1', 1, '1', '', '', '', '', '', '', ''),
  ('S2', 1, '1', '16:00-18:00', '16:00-18:00', '16:00-18:00', '16:00-18:00', '16:00-18:00', '16:00-18:00', '16:00-18:00'),
  ('S3', 1, '1', '', '', '', '', '', '', '');
INSERT INTO pay_group VALUES (1, '普通', '普通', 'General');
INSERT INTO patient VALUES ('P1', '陳小明', 'Chan Siu Ming', 'A1234567', 1), ('P2', '李小華', 'Lee Siu Wah', 'B7654321', 1),
  ('P3', '黃大仙', '', 'C1111111', 1), ('P4', '張美玲', 'Cheung Mei Ling', 'D2222222', 1);
INSERT INTO registration (reg_id, pat_id, staff_id, reg_cmp_name_tc, reg_cmp_name_sc, reg_cmp_name_en, reg_cmp_code,
  reg_start_time, reg_end_time, regStatus_id, reg_location_id, room_id) VALUES
  ('EX1', 'P1', 'S1', '陳醫師', '陈医师', 'Dr Chan', 'C001', CURDATE() + INTERVAL 540 MINUTE, CURDATE() + INTERVAL 600 MINUTE, 1, '1', 'R1'),
  ('EX2', 'P2', 'S1', '陳醫師', '陈医师', 'Dr Chan', 'C001', CURDATE() + INTERVAL 630 MINUTE, CURDATE() + INTERVAL 660 MINUTE, 2, '1', 'R1'),
  ('EX3', 'P3', 'S2', '李醫師', '李医师', 'Dr Lee', 'C002', CURDATE() + INTERVAL 570 MINUTE, CURDATE() + INTERVAL 630 MINUTE, 3, '1', 'R2'),
  ('EX4', 'P4', 'S3', '黃醫師', '黄医师', 'Dr Wong', 'C003', CURDATE() + INTERVAL 840 MINUTE, CURDATE() + INTERVAL 900 MINUTE, 6, '1', '');
