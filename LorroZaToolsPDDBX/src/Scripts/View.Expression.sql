-- The named expressions and the system variables under the names the configuration import's checks give them
-- (ExpressionHandler, VariableHandler of 006).
CREATE VIEW [dbo].[Expression] AS SELECT * FROM [dbo].[Named_Expression]
GO
CREATE VIEW [dbo].[Variable] AS SELECT * FROM [dbo].[System_Variable]
GO
