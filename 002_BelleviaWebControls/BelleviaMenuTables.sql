-- Tables that UltimateMenu.DataBind reads when DatabaseConnStr and DatabaseMenuID are set.
-- Every column other than those the code names becomes an attribute of its Menu, Group or Item.
CREATE TABLE BelleviaMenu (
    ID VARCHAR(50) NOT NULL PRIMARY KEY,
    xmltag VARCHAR(255),
    Layout VARCHAR(20)
);

CREATE TABLE BelleviaMenuGroup (
    ID VARCHAR(50) NOT NULL PRIMARY KEY,
    MenuID VARCHAR(50) NOT NULL REFERENCES BelleviaMenu (ID),
    Layout VARCHAR(20)
);

-- ParentItemID is 'MenuRoot' for the top items; GroupID names the group of the item's children.
CREATE TABLE BelleviaMenuItem (
    ID VARCHAR(50) NOT NULL PRIMARY KEY,
    MenuID VARCHAR(50) NOT NULL REFERENCES BelleviaMenu (ID),
    GroupID VARCHAR(50) REFERENCES BelleviaMenuGroup (ID),
    ParentItemID VARCHAR(50) NOT NULL,
    SortOrder INTEGER NOT NULL,
    Caption VARCHAR(255),
    URL VARCHAR(255)
);
