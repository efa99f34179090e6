-- AssessmentDB: the tables and columns the application reads and writes, then the rows
-- that no page creates (lookup lists and the first administrator).
-- No foreign keys: the application removes parents before children and stores TestNoID 0
-- for a test that has no number yet.

CREATE TABLE Admins (
    AdminID     INT IDENTITY(1,1) PRIMARY KEY,
    Firstname   NVARCHAR(100) NULL,
    Lastname    NVARCHAR(100) NULL
);

CREATE TABLE Teachers (
    TeacherID        INT IDENTITY(1,1) PRIMARY KEY,
    Firstname        NVARCHAR(100) NULL,
    Middlename       NVARCHAR(100) NULL,
    Lastname         NVARCHAR(100) NULL,
    Emailaddress     NVARCHAR(255) NULL,
    Joindate         DATETIME NULL,
    CurrentCourseID  INT NULL,
    CurrentClassID   INT NULL,
    CurrentSubjectID INT NULL,
    SchoolID         INT NULL,
    GradeLevelID     INT NULL,
    DistrictID       INT NULL,
    CityID           INT NULL,
    StateID          INT NULL
);

CREATE TABLE Students (
    StudentID    INT IDENTITY(1,1) PRIMARY KEY,
    Firstname    NVARCHAR(100) NULL,
    Lastname     NVARCHAR(100) NULL,
    Joindate     DATETIME NULL,
    SchoolID     INT NULL,
    GradeLevelID INT NULL
);

CREATE TABLE TeacherMessages (
    MessageID INT IDENTITY(1,1) PRIMARY KEY,
    TeacherID INT NULL,
    StudentID INT NULL,
    Message   NVARCHAR(MAX) NULL,
    Created   DATETIME NOT NULL DEFAULT (GETDATE())
);

CREATE TABLE States (
    StateID   INT IDENTITY(1,1) PRIMARY KEY,
    Statename NVARCHAR(100) NULL
);

CREATE TABLE Cities (
    CityID   INT IDENTITY(1,1) PRIMARY KEY,
    Cityname NVARCHAR(100) NULL,
    StateID  INT NULL
);

CREATE TABLE SchoolDistricts (
    DistrictID   INT IDENTITY(1,1) PRIMARY KEY,
    Districtname NVARCHAR(255) NULL,
    StateID      INT NULL,
    CityID       INT NULL
);

CREATE TABLE Schools (
    SchoolID         INT IDENTITY(1,1) PRIMARY KEY,
    Schoolname       NVARCHAR(255) NULL,
    StateID          INT NULL,
    CityID           INT NULL,
    SchoolDistrictID INT NULL
);

CREATE TABLE GradeLevels (
    GradeLevelID   INT IDENTITY(1,1) PRIMARY KEY,
    GradeLevelname NVARCHAR(100) NULL
);

CREATE TABLE Classes (
    ClassID   INT IDENTITY(1,1) PRIMARY KEY,
    Classname NVARCHAR(255) NULL
);

CREATE TABLE Subjects (
    SubjectID    INT IDENTITY(1,1) PRIMARY KEY,
    Subjectname  NVARCHAR(255) NULL,
    ClassID      INT NULL,
    GradeLevelID INT NULL
);

-- The classes a teacher teaches, with credit hours and schedule.
CREATE TABLE TeachersClasses (
    EntryID       INT IDENTITY(1,1) PRIMARY KEY,
    TeacherID     INT NULL,
    ClassID       INT NULL,
    NumCreditHrs  FLOAT NULL,
    ClassDuration NVARCHAR(50) NULL,
    StartDate     DATETIME NULL,
    EndDate       DATETIME NULL,
    Starttime     NVARCHAR(50) NULL,
    Endtime       NVARCHAR(50) NULL
);

-- The subjects a teacher teaches in one of the teacher's classes.
CREATE TABLE TeachersSubjects (
    EntryID   INT IDENTITY(1,1) PRIMARY KEY,
    TeacherID INT NULL,
    ClassID   INT NULL,
    SubjectID INT NULL
);

CREATE TABLE QuestionTypes (
    QuestionTypeID INT IDENTITY(1,1) PRIMARY KEY,
    QuestionType   NVARCHAR(100) NULL
);

CREATE TABLE Standards (
    StandardID   INT IDENTITY(1,1) PRIMARY KEY,
    Standardname NVARCHAR(500) NULL
);

CREATE TABLE Periods (
    PeriodID   INT IDENTITY(1,1) PRIMARY KEY,
    Periodname NVARCHAR(100) NULL
);

CREATE TABLE Questions (
    QuestionID     INT IDENTITY(1,1) PRIMARY KEY,
    TeacherID      INT NULL,
    QuestionStem   NVARCHAR(MAX) NULL,
    Description    NVARCHAR(MAX) NULL,
    QuestionTypeID INT NULL,
    StandardID     INT NULL,
    GradeLevelID   INT NULL,
    ClassID        INT NULL,
    SubjectID      INT NULL,
    ImageURLOrPath NVARCHAR(500) NULL,
    SoundURLorPath NVARCHAR(500) NULL
);

CREATE TABLE Answers (
    AnswerID   INT IDENTITY(1,1) PRIMARY KEY,
    QuestionID INT NULL,
    AnswerText NVARCHAR(MAX) NULL,
    IsCorrect  BIT NULL
);

CREATE TABLE Assessments (
    AssessmentID   INT IDENTITY(1,1) PRIMARY KEY,
    TeacherID      INT NULL,
    Assessmentname NVARCHAR(255) NULL,
    Description    NVARCHAR(MAX) NULL,
    Created        DATETIME NOT NULL DEFAULT (GETDATE())
);

CREATE TABLE AssessmentsQuestions (
    EntryID      INT IDENTITY(1,1) PRIMARY KEY,
    AssessmentID INT NULL,
    QuestionID   INT NULL,
    TeacherID    INT NULL
);

CREATE TABLE Courses (
    CourseID      INT IDENTITY(1,1) PRIMARY KEY,
    Classname     NVARCHAR(255) NULL,
    Description   NVARCHAR(MAX) NULL,
    SubjectID     INT NULL,
    PeriodID      INT NULL,
    Startdate     DATETIME NULL,
    Enddate       DATETIME NULL,
    Starttime     NVARCHAR(50) NULL,
    Endtime       NVARCHAR(50) NULL,
    NoOfCreditHrs FLOAT NULL
);

CREATE TABLE TeachersCourses (
    EntryID   INT IDENTITY(1,1) PRIMARY KEY,
    TeacherID INT NULL,
    CourseID  INT NULL
);

CREATE TABLE CoursesSubjects (
    EntryID   INT IDENTITY(1,1) PRIMARY KEY,
    CourseID  INT NULL,
    SubjectID INT NULL,
    TeacherID INT NULL
);

CREATE TABLE CoursesStudents (
    EntryID   INT IDENTITY(1,1) PRIMARY KEY,
    StudentID INT NULL,
    CourseID  INT NULL
);

CREATE TABLE TestNumbers (
    TestNoID   INT IDENTITY(1,1) PRIMARY KEY,
    TestNo     NVARCHAR(50) NULL,
    IsActive   BIT NULL,
    Expirydate DATETIME NULL
);

CREATE TABLE Tests (
    TestID      INT IDENTITY(1,1) PRIMARY KEY,
    Testname    NVARCHAR(255) NULL,
    Description NVARCHAR(MAX) NULL,
    Startdate   DATETIME NULL,
    Starttime   NVARCHAR(50) NULL,
    Endtime     NVARCHAR(50) NULL,
    TeacherID   INT NULL,
    TestNoID    INT NULL,
    Created     DATETIME NULL,
    Updated     DATETIME NULL
);

CREATE TABLE TestsAssessments (
    EntryID      INT IDENTITY(1,1) PRIMARY KEY,
    TestID       INT NULL,
    AssessmentID INT NULL,
    TeacherID    INT NULL
);

CREATE TABLE StudentsTests (
    EntryID           INT IDENTITY(1,1) PRIMARY KEY,
    StudentID         INT NULL,
    TestID            INT NULL,
    TeacherID         INT NULL,
    TestNoID          INT NULL,
    IsActive          BIT NULL,
    IsComplete        BIT NULL,
    TestCompletedDate DATETIME NULL,
    ScoreOutof100     FLOAT NULL
);

CREATE TABLE TestingData (
    EntryID       INT IDENTITY(1,1) PRIMARY KEY,
    TestID        INT NULL,
    AssessmentID  INT NULL,
    StudentID     INT NULL,
    QuestionID    INT NULL,
    QuestionType  INT NULL,
    AnswerEntryID INT NULL,
    AnswerText    NVARCHAR(MAX) NULL,
    isSelected    BIT NULL
);

-- Rows no page creates. Identities are given in insertion order, starting at 1.

-- QuestionTypes: the code switches on these ids.
INSERT INTO QuestionTypes (QuestionType) VALUES
    (N'Yes/No'), (N'Short Answer'), (N'Single Choice'), (N'Multiple Choices');

INSERT INTO GradeLevels (GradeLevelname) VALUES
    (N'Grade 6'), (N'Grade 7'), (N'Grade 8'), (N'Grade 9'), (N'Grade 10'), (N'Grade 11'), (N'Grade 12');

INSERT INTO Classes (Classname) VALUES
    (N'Mathematics'), (N'Science'), (N'English'), (N'History');

INSERT INTO Subjects (Subjectname, ClassID, GradeLevelID) VALUES
    (N'Algebra', 1, 4), (N'Geometry', 1, 5),
    (N'Biology', 2, 4), (N'Chemistry', 2, 6),
    (N'Grammar', 3, 1), (N'Literature', 3, 5),
    (N'World History', 4, 4), (N'Civics', 4, 7);

INSERT INTO Standards (Standardname) VALUES
    (N'Number and Quantity'), (N'Algebraic Reasoning'), (N'Geometry and Measurement'),
    (N'Life Science'), (N'Physical Science'), (N'Reading Literature'), (N'Writing'),
    (N'Historical Thinking');

INSERT INTO Periods (Periodname) VALUES
    (N'Period 1'), (N'Period 2'), (N'Period 3'), (N'Period 4'), (N'Period 5'), (N'Period 6');

INSERT INTO States (Statename) VALUES (N'Texas'), (N'Ohio');

INSERT INTO Cities (Cityname, StateID) VALUES (N'Austin', 1), (N'Houston', 1), (N'Columbus', 2);

INSERT INTO SchoolDistricts (Districtname, StateID, CityID) VALUES
    (N'Austin Independent School District', 1, 1),
    (N'Houston Independent School District', 1, 2),
    (N'Columbus City Schools', 2, 3);

INSERT INTO Schools (Schoolname, StateID, CityID, SchoolDistrictID) VALUES
    (N'Lakeside High School', 1, 1, 1),
    (N'Riverside Middle School', 1, 2, 2),
    (N'Central High School', 2, 3, 3);

-- The first administrator: logs in with ID 1 and last name Administrator.
INSERT INTO Admins (Firstname, Lastname) VALUES (N'Site', N'Administrator');
