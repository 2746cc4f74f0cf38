-- Example data, names, passwords and features encrypted with the example's key "RentKey" as T11_ writes them.
-- Group 1 (Managers) and its desktop user admin / admin123.
INSERT INTO secUsers (User_ID, User_name, User_pass, Parent_Id, wFeatures) VALUES (1, 'Managers', '', 0, 'zaVxDfNpDIHDUY62yg/3bg==');
INSERT INTO secUsers (User_ID, User_name, User_pass, Parent_Id, wFeatures) VALUES (2, 'admin', 'BhHbtd9WmaQ5At0wAkVGDA==', 1, 'zaVxDfNpDIHDUY62yg/3bg==');
-- Web user webuser / webpass (user id 2, admin, active), who may open and edit contracts but not add them.
INSERT INTO secWebUsers (User_id, User_name, User_pass, WFeatures, Email, Expired, Expires, Expire_date)
    VALUES (2, 'VOxlF1S+tjWlFLPpKPLi1A==', 'c31cnNVMw80DRZzHmoIxDA==', 'kfQc31h+XwdQQXSklE4vqg==', 'BW365iz4awo1FOlxfrwYB1rH0sCfKIHtj4UEoVOz8hc=', 0, 0, 0);
INSERT INTO secwebUsersList (User_id, Sec_ID, Sec_name, wFeatures) VALUES (2, 1, 'Contract_Edit', 'DpgP5lSzdtkj2OKbHNJR+Q==');
-- Firm 1 with its branch 2.
INSERT INTO Firms (Firm_id, Parent_id) VALUES (1, 0);
INSERT INTO Firms (Firm_id, Parent_id) VALUES (2, 1);
INSERT INTO Settings (Setting_id, Setting_name, Setting_value, Dept_ID, User_ID) VALUES (1, 'FirmInfo_Name', 'Example Car Rental', 0, 0);
