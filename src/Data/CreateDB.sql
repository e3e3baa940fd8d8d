CREATE DATABASE [{CompanyName}]
ON PRIMARY (NAME = N'{CompanyName}', FILENAME = N'{SQLDataPath}{CompanyName}.mdf')
LOG ON (NAME = N'{CompanyName}_log', FILENAME = N'{SQLDataPath}{CompanyName}_log.ldf')
