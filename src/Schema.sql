CREATE TABLE secUsers (
    User_ID INT NOT NULL PRIMARY KEY,
    User_name NVARCHAR(100),
    User_pass NVARCHAR(200),
    Parent_Id INT,
    wFeatures NVARCHAR(200)
);

CREATE TABLE secWebUsers (
    User_id INT NOT NULL PRIMARY KEY,
    User_name NVARCHAR(200),
    User_pass NVARCHAR(200),
    WFeatures NVARCHAR(200),
    Email NVARCHAR(200),
    PrimaryEmail NVARCHAR(200),
    SeconderyEmail NVARCHAR(200),
    Email2 NVARCHAR(200),
    Email3 NVARCHAR(200),
    Expired BIT,
    Expires BIT,
    Expire_date INT
);

CREATE TABLE secwebUsersList (
    User_id INT NOT NULL,
    Sec_ID INT NOT NULL,
    Sec_name NVARCHAR(100),
    wFeatures NVARCHAR(200),
    PRIMARY KEY (User_id, Sec_ID)
);

CREATE TABLE Settings (
    Setting_id INT NOT NULL PRIMARY KEY,
    Setting_name NVARCHAR(100),
    Setting_value NVARCHAR(1000),
    Dept_ID INT,
    User_ID INT
);

CREATE TABLE Firms (
    Firm_id INT NOT NULL PRIMARY KEY,
    Parent_id INT
);
