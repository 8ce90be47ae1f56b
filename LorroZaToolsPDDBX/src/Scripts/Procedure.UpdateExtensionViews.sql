-- The views of every extension made again (ExtensionSQL.UpdateViews).
CREATE FUNCTION [dbo].[UpdateExtensionViews]() RETURNS void LANGUAGE plpgsql AS $$
DECLARE
	id int;
BEGIN
	FOR id IN SELECT extensionid FROM extension LOOP
		PERFORM updateextensionview(id);
	END LOOP;
END
$$
GO
