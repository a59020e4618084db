-- The enrollment database (MariaDB), reached through the SQL Server stand-in (stubs/SqlServer).
-- A call's parameter @Name is the procedure's parameter Name; a procedure gives SQL Server's return
-- status in its OUT RETURN_VALUE parameter. Columns are qualified with their table's alias, since an
-- unqualified name that is also a parameter's name means the parameter.

CREATE TABLE IF NOT EXISTS Vendors (
    VendorID INT PRIMARY KEY,
    Name VARCHAR(50) NOT NULL
);

CREATE TABLE IF NOT EXISTS Locations (
    LocID INT PRIMARY KEY,
    City VARCHAR(50) NOT NULL
);

CREATE TABLE IF NOT EXISTS Students (
    StudentID INT AUTO_INCREMENT PRIMARY KEY,
    FName VARCHAR(50),
    LName VARCHAR(50) NOT NULL,
    Organization VARCHAR(100),
    Email VARCHAR(100) NOT NULL,
    Pwd VARCHAR(100) NOT NULL,
    Address VARCHAR(100),
    City VARCHAR(50),
    State VARCHAR(20),
    ZipCode VARCHAR(10),
    Phone VARCHAR(20),
    SubNo VARCHAR(50)
);

CREATE TABLE IF NOT EXISTS Classes (
    ClassID INT AUTO_INCREMENT PRIMARY KEY,
    Description VARCHAR(255),
    CourseNum VARCHAR(20) NOT NULL,
    LocID INT NOT NULL REFERENCES Locations (LocID),
    VendorID INT NOT NULL REFERENCES Vendors (VendorID),
    ClassDate DATETIME NOT NULL,
    Days TINYINT UNSIGNED NOT NULL DEFAULT 0,
    StartTime VARCHAR(20),
    Syllabus VARCHAR(255),
    Product VARCHAR(100),
    Cost INT NOT NULL,
    Capacity INT NOT NULL,
    Instructor VARCHAR(100),
    InstructorEmail VARCHAR(100)
);

CREATE TABLE IF NOT EXISTS Enrollments (
    EnrollID INT AUTO_INCREMENT PRIMARY KEY,
    ClassID INT NOT NULL REFERENCES Classes (ClassID),
    StudentID INT NOT NULL REFERENCES Students (StudentID),
    Cost DECIMAL(10, 2) NOT NULL,
    WebEnroll BOOLEAN NOT NULL,
    EnrollDate DATETIME NOT NULL
);

INSERT IGNORE INTO Vendors (VendorID, Name) VALUES (1, 'Microsoft'), (2, 'Sybase'), (4, 'Oracle');
INSERT IGNORE INTO Locations (LocID, City) VALUES
    (1, 'Kansas City'), (2, 'Des Moines'), (3, 'Omaha'), (4, 'St. Louis'), (5, 'Nashville');

DELIMITER //

CREATE OR REPLACE PROCEDURE usp_GetClass (IN ClassID INT)
BEGIN
    SELECT c.Description, c.CourseNum, l.City, c.Days, c.StartTime, c.Syllabus, c.ClassDate,
           c.Product, v.Name AS Vendor, c.Cost
    FROM Classes c JOIN Locations l ON l.LocID = c.LocID JOIN Vendors v ON v.VendorID = c.VendorID
    WHERE c.ClassID = ClassID;
END //

CREATE OR REPLACE PROCEDURE usp_GetSchedule (IN LocID INT, IN VendorID INT, IN Advance INT)
BEGIN
    SELECT c.ClassID, c.Description, c.ClassDate, c.CourseNum, c.Days, c.StartTime, c.Product
    FROM Classes c
    WHERE c.LocID = LocID AND c.VendorID = VendorID
      AND c.ClassDate >= CURDATE() AND c.ClassDate < CURDATE() + INTERVAL Advance + 1 DAY
    ORDER BY c.ClassDate;
END //

CREATE OR REPLACE PROCEDURE usp_GetSearch ()
BEGIN
    SELECT v.Name, v.VendorID FROM Vendors v ORDER BY v.Name;
    SELECT l.City, l.LocID FROM Locations l ORDER BY l.City;
END //

CREATE OR REPLACE PROCEDURE usp_IsFull (IN ClassID INT, OUT RETURN_VALUE INT)
BEGIN
    SELECT IF(COUNT(e.EnrollID) >= c.Capacity, 1, 0) INTO RETURN_VALUE
    FROM Classes c LEFT JOIN Enrollments e ON e.ClassID = c.ClassID
    WHERE c.ClassID = ClassID GROUP BY c.ClassID, c.Capacity;
END //

CREATE OR REPLACE PROCEDURE usp_CalcCost (IN ClassID INT, OUT RETURN_VALUE INT)
BEGIN
    SELECT c.Cost INTO RETURN_VALUE FROM Classes c WHERE c.ClassID = ClassID;
END //

CREATE OR REPLACE PROCEDURE usp_AddEnrollment (IN Cost DECIMAL(10, 2), IN ClassID INT, IN StudentID INT,
    IN WebEnroll BOOLEAN, OUT RETURN_VALUE INT)
BEGIN
    INSERT INTO Enrollments (ClassID, StudentID, Cost, WebEnroll, EnrollDate)
    VALUES (ClassID, StudentID, Cost, WebEnroll, NOW());
    SET RETURN_VALUE = LAST_INSERT_ID();
END //

CREATE OR REPLACE PROCEDURE usp_GetTranscript (IN StudentID INT)
BEGIN
    SELECT e.StudentID, e.EnrollID, c.ClassDate AS `Date`, l.City, c.Instructor, c.InstructorEmail,
           v.Name AS VendorName, c.CourseNum, c.Description AS CourseDesc, c.Days,
           s.Organization AS StudentOrganization
    FROM Enrollments e JOIN Classes c ON c.ClassID = e.ClassID
    JOIN Locations l ON l.LocID = c.LocID JOIN Vendors v ON v.VendorID = c.VendorID
    JOIN Students s ON s.StudentID = e.StudentID
    WHERE e.StudentID = StudentID ORDER BY c.ClassDate;
END //

CREATE OR REPLACE PROCEDURE usp_LoginStudent (IN Email VARCHAR(100), IN Pwd VARCHAR(100))
BEGIN
    SELECT s.StudentID, s.FName, s.LName, s.Organization, s.Email, s.Address, s.City, s.State,
           s.ZipCode, s.Phone
    FROM Students s WHERE s.Email = Email AND s.Pwd = Pwd;
END //

CREATE OR REPLACE PROCEDURE usp_GetStudent (IN StudentID INT)
BEGIN
    SELECT s.StudentID, s.FName, s.LName, s.Organization, s.Email, s.Address, s.City, s.State,
           s.ZipCode, s.Phone
    FROM Students s WHERE s.StudentID = StudentID;
END //

-- A new student's password is the email address.
CREATE OR REPLACE PROCEDURE usp_SaveStudent (IN StudentID INT, IN FName VARCHAR(50), IN LName VARCHAR(50),
    IN Company VARCHAR(100), IN Email VARCHAR(100), IN Address VARCHAR(100), IN City VARCHAR(50),
    IN State VARCHAR(20), IN ZipCode VARCHAR(10), IN Phone VARCHAR(20), OUT RETURN_VALUE INT)
BEGIN
    IF StudentID IS NULL THEN
        INSERT INTO Students (FName, LName, Organization, Email, Pwd, Address, City, State, ZipCode, Phone)
        VALUES (FName, LName, Company, Email, Email, Address, City, State, ZipCode, Phone);
        SET RETURN_VALUE = LAST_INSERT_ID();
    ELSE
        UPDATE Students s SET s.FName = FName, s.LName = LName, s.Organization = Company,
            s.Email = Email, s.Address = Address, s.City = City, s.State = State,
            s.ZipCode = ZipCode, s.Phone = Phone
        WHERE s.StudentID = StudentID;
        SET RETURN_VALUE = StudentID;
    END IF;
END //

CREATE OR REPLACE PROCEDURE usp_StudentExists (IN LName VARCHAR(50), IN Email VARCHAR(100), OUT StudentID INT)
BEGIN
    SELECT s.StudentID INTO StudentID FROM Students s
    WHERE s.Email = Email AND s.LName = LName ORDER BY s.StudentID LIMIT 1;
END //

CREATE OR REPLACE PROCEDURE usp_GetClasses (IN StudentID INT)
BEGIN
    SELECT COUNT(*) FROM Enrollments e WHERE e.StudentID = StudentID;
END //

CREATE OR REPLACE PROCEDURE usp_CheckSubNo (IN SubNo VARCHAR(50), OUT StudentID INT, OUT RETURN_VALUE INT)
BEGIN
    SELECT s.StudentID INTO StudentID FROM Students s WHERE s.SubNo = SubNo ORDER BY s.StudentID LIMIT 1;
    IF StudentID IS NULL THEN
        SET RETURN_VALUE = -1;
    ELSE
        SELECT CONCAT(s.FName, ' ', s.LName) AS FullName FROM Students s WHERE s.StudentID = StudentID;
        SET RETURN_VALUE = 0;
    END IF;
END //

CREATE OR REPLACE PROCEDURE usp_UpdateSubNo (IN SubNo VARCHAR(50), IN Email VARCHAR(100), IN Pwd VARCHAR(100),
    OUT StudentID INT, OUT RETURN_VALUE INT)
BEGIN
    SELECT s.StudentID INTO StudentID FROM Students s
    WHERE s.Email = Email AND s.Pwd = Pwd ORDER BY s.StudentID LIMIT 1;
    IF StudentID IS NULL THEN
        SET RETURN_VALUE = -1;
    ELSE
        UPDATE Students s SET s.SubNo = SubNo WHERE s.StudentID = StudentID;
        SELECT CONCAT(s.FName, ' ', s.LName) AS FullName FROM Students s WHERE s.StudentID = StudentID;
        SET RETURN_VALUE = 0;
    END IF;
END //

CREATE OR REPLACE PROCEDURE usp_ChangePass (IN Email VARCHAR(100), IN OldPwd VARCHAR(100), IN NewPwd VARCHAR(100),
    OUT RETURN_VALUE INT)
BEGIN
    UPDATE Students s SET s.Pwd = NewPwd WHERE s.Email = Email AND s.Pwd = OldPwd;
    SET RETURN_VALUE = IF(ROW_COUNT() > 0, 1, 0);
END //

CREATE OR REPLACE PROCEDURE usp_SaveClass (IN Description VARCHAR(255), IN CourseNum VARCHAR(20), IN LocID INT,
    IN VendorID INT, IN ClassDate DATETIME, IN Days TINYINT UNSIGNED, IN StartTime VARCHAR(20),
    IN Syllabus VARCHAR(255), IN Product VARCHAR(100), IN Cost INT, IN Capacity INT,
    IN Instructor VARCHAR(100), IN InstructorEmail VARCHAR(100), OUT RETURN_VALUE INT)
BEGIN
    INSERT INTO Classes (Description, CourseNum, LocID, VendorID, ClassDate, Days, StartTime, Syllabus,
        Product, Cost, Capacity, Instructor, InstructorEmail)
    VALUES (Description, CourseNum, LocID, VendorID, ClassDate, Days, StartTime, Syllabus,
        Product, Cost, Capacity, Instructor, InstructorEmail);
    SET RETURN_VALUE = LAST_INSERT_ID();
END //

DELIMITER ;
