CREATE TABLE QuickAssign (
    AssignID uniqueidentifier NOT NULL PRIMARY KEY,
    QItem nvarchar(30),
    ItemType smallint,
    UserField nvarchar(25)
);
