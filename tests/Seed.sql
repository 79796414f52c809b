-- The tests' own rows: one folder a job that changes data, so that the tests stay apart.
INSERT INTO UserAccounts VALUES ('ann', 'Ann Admin', 'ann@example.test'), ('ben', 'Ben Viewer', 'ben@example.test'),
    ('cat', 'Cat Helper', NULL), ('dan', 'Dan Nobody', NULL);
WITH RECURSIVE n(i) AS (SELECT 1 UNION SELECT i + 1 FROM n WHERE i < 11)
INSERT INTO UserAccounts SELECT 'user' || i, 'User ' || i, NULL FROM n;
INSERT INTO SecurityGroups VALUES (1, 'Helpdesk', 'The helpdesk team', 0), (2, 'Domain Admins', NULL, 1);
INSERT INTO SecurityGroupMembers VALUES (1, 'cat');
-- (ID, name, parent, folder, manual, propagates, site)
INSERT INTO PasswordLists VALUES (10, 'Shared', NULL, 1, 1, 0, 0), (20, 'Change', NULL, 1, 1, 0, 0), (30, 'Remove', NULL, 1, 1, 0, 0),
    (40, 'Propagating', NULL, 1, 1, 1, 0), (41, 'Nested Folder', 40, 1, 1, 0, 0), (42, 'Nested List', 40, 0, 0, 0, 0),
    (43, 'Outside', NULL, 1, 1, 0, 0), (50, 'Not Manual', NULL, 1, 0, 0, 0), (60, 'Remote Site', NULL, 1, 1, 0, 2), (70, 'Many', NULL, 1, 1, 0, 0);
INSERT INTO PasswordListACL (PasswordListID, UserID, SecurityGroupID, Permissions, AccessExpiresAt) VALUES
    (10, 'ann', NULL, 'A', NULL), (10, 'ben', NULL, 'V', '2027-03-01 17:30:00'), (10, NULL, 1, 'M', NULL), (10, NULL, 2, 'V', NULL),
    (20, 'ann', NULL, 'A', NULL), (20, 'ben', NULL, 'V', NULL), (20, NULL, 1, 'V', NULL), (30, 'ann', NULL, 'A', NULL), (30, 'ben', NULL, 'V', NULL),
    (40, 'ann', NULL, 'A', NULL), (40, 'ben', NULL, 'V', NULL), (40, NULL, 1, 'V', NULL), (41, 'ann', NULL, 'A', NULL), (41, 'ben', NULL, 'V', NULL),
    (41, NULL, 1, 'V', NULL), (42, 'ann', NULL, 'A', NULL), (42, 'ben', NULL, 'V', NULL), (42, NULL, 1, 'V', NULL), (43, 'ben', NULL, 'V', NULL),
    (40, 'dan', NULL, 'G', NULL), (50, 'ann', NULL, 'A', NULL), (60, 'ann', NULL, 'A', NULL), (60, 'ben', NULL, 'V', NULL);
INSERT INTO PasswordListACL (PasswordListID, UserID, Permissions) SELECT 70, UserID, 'V' FROM UserAccounts WHERE UserID LIKE 'user%';
