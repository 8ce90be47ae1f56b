-- The date of a date and time, at midnight.
CREATE FUNCTION [dbo].[GetDateOnly](value DATETIME) RETURNS DATETIME LANGUAGE sql IMMUTABLE AS $$
	SELECT date_trunc('day', value)::timestamp(3)
$$
GO
