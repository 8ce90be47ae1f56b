-- A value made literal for LIKE ... ESCAPE '~' (the rules' contains, starts-with and ends-with).
CREATE FUNCTION [dbo].[EscapeLike](value NVARCHAR(MAX)) RETURNS NVARCHAR(MAX) LANGUAGE sql IMMUTABLE AS $$
	SELECT replace(replace(replace(replace(value, '~', '~~'), '%', '~%'), '_', '~_'), '[', '~[')
$$
GO
