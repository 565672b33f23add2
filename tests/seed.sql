-- The tests' day: Monday 2026-01-05 at location 1. Patients are inserted by the tests (encrypted names).
DELETE FROM registration; DELETE FROM patient; DELETE FROM pay_group; DELETE FROM cmp_schedule;
DELETE FROM schedule; DELETE FROM staff; DELETE FROM room; DELETE FROM location; DELETE FROM general_setting;
INSERT INTO general_setting VALUES ('sche_use_timetable', '1'),
  ('registration_status_color', 'FFFF80;80FFFF;FFC080;C0C0FF;80FF80;C0C0C0;FF8080'),
  ('registration_cmp_color', 'ADD8E6;F08080;FFB6C1'), ('ttb_mode', '0'), ('reg_room_table_display', '1');
INSERT INTO location VALUES (1, 'Central'), (2, 'Kowloon');
INSERT INTO room VALUES ('R1', 'Room 1', 1), ('R2', 'Room 2', 1), ('R3', 'Room 3', 2);
INSERT INTO staff VALUES ('S1', '陳醫師', '陈医师', 'Dr Chan', 'C001', 1), ('S2', '李醫師', '李医师', 'Dr Lee', 'C002', 2),
  ('S3', '黃醫師', '黄医师', 'Dr Wong', 'C003', 3), ('S4', '何醫師', '何医师', 'Dr Ho', 'C004', 4), ('S9', '職員', '职员', 'Clerk', '', 9);
INSERT INTO schedule VALUES (1, 1, 1, '09:00', '12:00', 1, '14:00', '17:00', 0, '00:00', '00:00', 30);
-- S2 rests 10:00-11:00 on Mondays, S3 rests all Monday, S4 works only in February.
INSERT INTO cmp_schedule (staff_id, cmpSchedule_location_id, cmpSchedule_start_time, cmpSchedule_end_time, cmpSchedule_all, cmpSchedule_mon) VALUES
  ('S1', 1, NULL, NULL, '1', ''), ('S2', 1, NULL, NULL, '1', '10:00-11:00'),
  ('S3', 1, '2026-01-01', '2026-01-31', '0', '09:00-17:00'), ('S4', 1, '2026-02-01', '2026-02-28', '0', '');
INSERT INTO pay_group VALUES (1, '長者', '长者', 'Elderly');
INSERT INTO registration (reg_id, pat_id, staff_id, reg_cmp_name_tc, reg_cmp_name_sc, reg_cmp_name_en, reg_cmp_code,
  reg_start_time, reg_end_time, regStatus_id, reg_prepaid, reg_location_id, room_id) VALUES
  ('REG-A', 'P1', 'S1', '陳醫師', '陈医师', 'Dr Chan', 'C001', '2026-01-05 09:00', '2026-01-05 10:00', 1, 1, '1', 'R1'),
  ('REG-B', 'P2', 'S2', '李醫師', '李医师', 'Dr Lee', 'C002', '2026-01-05 09:30', '2026-01-05 10:00', 2, 0, '1', 'R2'),
  ('REG-PAST', 'P1', 'S1', '陳醫師', '陈医师', 'Dr Chan', 'C001', '2025-12-01 09:00', '2025-12-01 09:30', 6, 0, '1', 'R1'),
  ('REG-NEXT', 'P1', 'S1', '陳醫師', '陈医师', 'Dr Chan', 'C001', '2026-02-02 09:00', '2026-02-02 09:30', 1, 0, '1', 'R1');
