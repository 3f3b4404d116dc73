-- User functions that the web service's SQL calls.

-- dbo.WEEKDAY: weekday number of @Date counted from @FirstDay (1 = Sunday, 2 = Monday, ...),
-- like VB Weekday(date, firstDay): WEEKDAY(d, 1) gives Sunday = 1 ... Saturday = 7,
-- WEEKDAY(d, 2) gives Monday = 1 ... Sunday = 7. 1 January 1900 is a Monday; @@DATEFIRST is not used.
CREATE FUNCTION dbo.WEEKDAY (@Date datetime, @FirstDay int)
RETURNS int
AS
BEGIN
    RETURN (DATEDIFF(dd, '19000101', @Date) % 7 + 16 - @FirstDay) % 7 + 1
END
GO

-- dbo.GetDatetoYM: year and month (yyyyMM) of @Date moved by @Number months ('m') or days ('d').
CREATE FUNCTION dbo.GetDatetoYM (@Date datetime, @Part char(1), @Number int)
RETURNS varchar(6)
AS
BEGIN
    RETURN CASE
        WHEN @Part = 'm' THEN CONVERT(varchar(6), DATEADD(m, @Number, @Date), 112)
        WHEN @Part = 'd' THEN CONVERT(varchar(6), DATEADD(d, @Number, @Date), 112)
    END
END
GO

-- dbo.f_BinaryToBase64: base64 text of a binary value (a photo), NULL for NULL.
CREATE FUNCTION dbo.f_BinaryToBase64 (@Binary varbinary(max))
RETURNS varchar(max)
AS
BEGIN
    RETURN CAST('' AS xml).value('xs:base64Binary(sql:variable("@Binary"))', 'varchar(max)')
END
GO
