; CALL and RETURN with the fast bit keep W, STATUS and BSR through their shadows.
        list    p=18f4550
        #include <p18f4550.inc>
        org     0
        movlb   3
        movlw   0x42
        call    sub, FAST
        movwf   0x20, A         ; 0x42
        movff   BSR, 0x21       ; 3
        call    sub2            ; a plain RETURN leaves W as the subroutine left it
        movwf   0x22, A         ; 0x00
        goto    $
sub     movlb   5
        movlw   0x00
        return  FAST
sub2    movlw   0x00
        return
        end
