-- Seed of the stand-in database: bank 1, branch 5, its log-in user, one currency, the intermediate
-- and head-office accounts, and one customer.
INSERT INTO ECS_System_Values VALUES ('Sys_BankNum', '1'), ('Sys_BankName', 'مصرف الاختبار'), ('Sys_BranchNum', '5'),
  ('Sys_BranchName', 'الفرع الخامس'), ('Sys_BranchType', 'فرع'), ('Sys_BusinessDate', DATE_FORMAT(CURDATE(), '%Y/%m/%d')),
  ('RMT_RemoteActive', '2'), ('Mode_EOD_State', '0'), ('RMT_Waseet_IN', '9001'), ('RMT_Waseet_Out', '9002'),
  ('RMT_HTTP_Bdata', ''), ('AccNum_Hq_A', '9100'), ('AccNum_Hq_B', '9101'), ('Tr_Credit', '5'), ('Tr_Debit', '3');
INSERT INTO ECS_Users (US_Id, Us_Name, US_LoginName, US_Password) VALUES (1, 'Msys', 'Msys001005', 'ps005'), (2, 'سامر', 'samer', 'x');
INSERT INTO ECS_User_Permission VALUES (2, 'RMT_Orders');
INSERT INTO ECS_Currency VALUES (1, 'SYP', 'ليرة سورية', '#,##0.00', 2);
INSERT INTO ECS_TransCodes VALUES (3, 'سحب', 'Withdrawal'), (5, 'إيداع', 'Deposit');
INSERT INTO ECS_Master (Ma_AccId, Ma_AcNum, Ma_Ccy, Ma_Name, Ma_Mobile) VALUES (1, '9001', 1, 'وسيط الحوالات الواردة', ''),
  (2, '9002', 1, 'وسيط الحوالات الصادرة', ''), (3, '9100', 1, 'الإدارة العامة', ''), (4, '1001', 1, 'أحمد الحلبي', '0944000001');
INSERT INTO ECS_Master_SC (MS_AccId, MA_SC39) VALUES (1, '10'), (2, '10'), (3, '10'), (4, '10');
