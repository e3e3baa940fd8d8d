USE [{CompanyName}]

CREATE TABLE DatabaseTranslationTable (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Type nvarchar(20) NOT NULL,
    sv nvarchar(100) NOT NULL,
    [en-us] nvarchar(100) NOT NULL
)
