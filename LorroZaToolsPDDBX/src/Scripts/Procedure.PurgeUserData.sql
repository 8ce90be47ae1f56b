-- Before a user is deleted (User.Delete): the rows that belong to the user alone, its group memberships and
-- access control entries.
CREATE FUNCTION [dbo].[PurgeUserData](username NVARCHAR(256)) RETURNS void LANGUAGE plpgsql AS $$
DECLARE
	uid int;
BEGIN
	SELECT identityid INTO uid FROM "identity" WHERE identitytype = 0 AND lower(name) = lower(username);
	IF uid IS NULL THEN RETURN; END IF;
	DELETE FROM group_member WHERE memberid = uid;
	DELETE FROM ace WHERE identityid = uid;
END
$$
GO
