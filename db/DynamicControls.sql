-- The site's database for MariaDB: its tables, the dq_ procedures and a little sample data.
-- Procedure parameters are named like the columns, so the columns are qualified inside them.
DROP DATABASE IF EXISTS DynamicControls;
CREATE DATABASE DynamicControls;
USE DynamicControls;

CREATE TABLE CustomerTypes (
    CustomerTypeID INT AUTO_INCREMENT PRIMARY KEY,
    Name VARCHAR(50) NOT NULL
);

CREATE TABLE Customers (
    CustomerID INT AUTO_INCREMENT PRIMARY KEY,
    Name VARCHAR(50) NOT NULL,
    CustomerTypeID INT NOT NULL REFERENCES CustomerTypes (CustomerTypeID)
);

CREATE TABLE DynamicQuestions (
    DynamicQuestionID INT AUTO_INCREMENT PRIMARY KEY,
    CustomerTypeID INT NOT NULL REFERENCES CustomerTypes (CustomerTypeID),
    QuestionText VARCHAR(255) NOT NULL,
    ControlSrc VARCHAR(255) NOT NULL
);

CREATE TABLE DynamicAnswers (
    CustomerID INT NOT NULL REFERENCES Customers (CustomerID),
    DynamicQuestionID INT NOT NULL REFERENCES DynamicQuestions (DynamicQuestionID),
    StringAnswer TEXT,
    IntegerAnswer INT,
    DoubleAnswer DOUBLE,
    DateAnswer DATETIME,
    CurrencyAnswer DECIMAL(19, 4),
    BooleanAnswer BOOLEAN,
    PRIMARY KEY (CustomerID, DynamicQuestionID)
);

CREATE TABLE ProductLines (
    ProductLineID INT AUTO_INCREMENT PRIMARY KEY,
    Name VARCHAR(50) NOT NULL
);

CREATE TABLE Products (
    ProductID INT AUTO_INCREMENT PRIMARY KEY,
    ProductLineID INT NOT NULL REFERENCES ProductLines (ProductLineID),
    Name VARCHAR(50) NOT NULL
);

CREATE PROCEDURE dq_GetAllCustomers()
    SELECT c.CustomerID, c.Name, t.Name AS CustomerType
    FROM Customers c JOIN CustomerTypes t ON t.CustomerTypeID = c.CustomerTypeID
    ORDER BY c.Name;

CREATE PROCEDURE dq_GetCustomerInformation(IN CustomerID INT)
    SELECT c.CustomerID, c.Name, c.CustomerTypeID FROM Customers c WHERE c.CustomerID = CustomerID;

CREATE PROCEDURE dq_GetDynamicQuestionsForCustomerType(IN CustomerTypeID INT)
    SELECT q.DynamicQuestionID, q.QuestionText, q.ControlSrc
    FROM DynamicQuestions q WHERE q.CustomerTypeID = CustomerTypeID
    ORDER BY q.DynamicQuestionID;

CREATE PROCEDURE dq_GetDynamicAnswersForCustomer(IN CustomerID INT)
    SELECT a.DynamicQuestionID, a.StringAnswer, a.IntegerAnswer, a.DoubleAnswer, a.DateAnswer,
           a.CurrencyAnswer, a.BooleanAnswer
    FROM DynamicAnswers a WHERE a.CustomerID = CustomerID;

-- One answer per customer and question: saving again replaces it.
CREATE PROCEDURE dq_AddDynamicAnswer(IN CustomerID INT, IN DynamicQuestionID INT, IN StringAnswer TEXT,
        IN IntegerAnswer INT, IN DoubleAnswer DOUBLE, IN DateAnswer DATETIME,
        IN CurrencyAnswer DECIMAL(19, 4), IN BooleanAnswer BOOLEAN)
    REPLACE INTO DynamicAnswers (CustomerID, DynamicQuestionID, StringAnswer, IntegerAnswer, DoubleAnswer,
        DateAnswer, CurrencyAnswer, BooleanAnswer)
    VALUES (CustomerID, DynamicQuestionID, StringAnswer, IntegerAnswer, DoubleAnswer,
        DateAnswer, CurrencyAnswer, BooleanAnswer);

INSERT INTO CustomerTypes (CustomerTypeID, Name) VALUES (1, 'Retail'), (2, 'Wholesale');
INSERT INTO Customers (CustomerID, Name, CustomerTypeID) VALUES
    (1, 'Alice Adams', 1), (2, 'Bob Brown', 2), (3, 'Carol Clark', 2);
INSERT INTO DynamicQuestions (DynamicQuestionID, CustomerTypeID, QuestionText, ControlSrc) VALUES
    (1, 1, 'How did you hear about us?', 'DQStringQuestion.ascx'),
    (2, 2, 'Who is your buyer?', 'DQStringQuestion.ascx'),
    (3, 2, 'Which product do you order most?', 'DQProduct.ascx');
INSERT INTO ProductLines (ProductLineID, Name) VALUES (1, 'Hardware'), (2, 'Software');
INSERT INTO Products (ProductID, ProductLineID, Name) VALUES
    (1, 1, 'Keyboard'), (2, 1, 'Monitor'), (3, 2, 'Compiler'), (4, 2, 'Editor');
INSERT INTO DynamicAnswers (CustomerID, DynamicQuestionID, StringAnswer, IntegerAnswer) VALUES
    (1, 1, 'From a friend', NULL), (2, 2, 'Dana Diaz', NULL), (2, 3, NULL, 4);
