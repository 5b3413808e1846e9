CREATE PROCEDURE SYMETIX_DIMAJ_spTransactionNotification
	@object_type NVARCHAR(30),
	@transaction_type NCHAR(1),
	@num_of_cols_in_key INT,
	@list_of_key_cols_tab_del NVARCHAR(255),
	@list_of_cols_val_tab_del NVARCHAR(255)
AS
BEGIN
	-- Called once for each document whose lines were updated, before the commit.
	-- Answer a non-zero error code and a message to refuse the update.
	SELECT 0 AS "error", '' AS "error_message"
END
