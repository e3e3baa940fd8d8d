USE [{CompanyName}]

CREATE TABLE ClientTable (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name nvarchar(100) NULL
)
